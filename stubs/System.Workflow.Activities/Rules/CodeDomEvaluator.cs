// Part of the stand-in for System.Workflow.Activities (WF 3 rules, empty in Mono): checks and evaluates the
// CodeDom expressions that rules are built from (this, literals, properties, method calls, ==, >, && and ||).
using System.CodeDom;
using System.Linq;
using System.Reflection;
using System.Workflow.ComponentModel.Compiler;

namespace System.Workflow.Activities.Rules
{
    internal static class CodeDomEvaluator
    {
        internal static bool Fail(RuleValidation validation, string error)
        {
            validation.Errors.Add(new ValidationError(error, 0));
            return false;
        }

        internal static bool Validate(CodeExpression expression, RuleValidation validation) => TypeOf(expression, validation) != null;

        // The static type of the expression, or null after adding an error when a member or type is not found.
        private static Type TypeOf(CodeExpression expression, RuleValidation validation)
        {
            switch (expression)
            {
                case CodeThisReferenceExpression _:
                    return validation.ThisType;
                case CodePrimitiveExpression primitive:
                    return primitive.Value?.GetType() ?? typeof(object);
                case CodeTypeReferenceExpression typeReference:
                    return FindType(typeReference.Type.BaseType) ?? Error(validation, "Type " + typeReference.Type.BaseType + " not found.");
                case CodePropertyReferenceExpression property:
                    var owner = TypeOf(property.TargetObject, validation);
                    return owner == null ? null : owner.GetProperty(property.PropertyName)?.PropertyType ?? Error(validation, "Property " + property.PropertyName + " not found on " + owner + ".");
                case CodeMethodInvokeExpression invoke:
                    var target = TypeOf(invoke.Method.TargetObject, validation);
                    var args = invoke.Parameters.Cast<CodeExpression>().Select(p => TypeOf(p, validation)).ToArray();
                    if (target == null || args.Contains(null))
                    {
                        return null;
                    }

                    return FindMethod(target, invoke.Method.MethodName, args, invoke.Method.TargetObject is CodeTypeReferenceExpression)?.ReturnType ?? Error(validation, "Method " + invoke.Method.MethodName + " not found on " + target + ".");
                case CodeBinaryOperatorExpression binary when binary.Operator == CodeBinaryOperatorType.BooleanAnd || binary.Operator == CodeBinaryOperatorType.BooleanOr
                                                            || binary.Operator == CodeBinaryOperatorType.ValueEquality || binary.Operator == CodeBinaryOperatorType.GreaterThan:
                    return TypeOf(binary.Left, validation) != null & TypeOf(binary.Right, validation) != null ? typeof(bool) : null;
                default:
                    return Error(validation, expression?.GetType().Name + " is not supported.");
            }
        }

        private static Type Error(RuleValidation validation, string error)
        {
            Fail(validation, error);
            return null;
        }

        internal static object Evaluate(CodeExpression expression, object thisObject)
        {
            switch (expression)
            {
                case CodeThisReferenceExpression _:
                    return thisObject;
                case CodePrimitiveExpression primitive:
                    return primitive.Value;
                case CodePropertyReferenceExpression property:
                    var owner = Evaluate(property.TargetObject, thisObject);
                    return owner.GetType().GetProperty(property.PropertyName).GetValue(owner);
                case CodeMethodInvokeExpression invoke:
                    var isStatic = invoke.Method.TargetObject is CodeTypeReferenceExpression;
                    var target = isStatic ? null : Evaluate(invoke.Method.TargetObject, thisObject);
                    var type = isStatic ? FindType(((CodeTypeReferenceExpression)invoke.Method.TargetObject).Type.BaseType) : target.GetType();
                    var args = invoke.Parameters.Cast<CodeExpression>().Select(p => Evaluate(p, thisObject)).ToArray();
                    return FindMethod(type, invoke.Method.MethodName, args.Select(a => a?.GetType() ?? typeof(object)).ToArray(), isStatic).Invoke(target, args);
                case CodeBinaryOperatorExpression binary:
                    switch (binary.Operator)
                    {
                        case CodeBinaryOperatorType.BooleanAnd:
                            return (bool)Evaluate(binary.Left, thisObject) && (bool)Evaluate(binary.Right, thisObject);
                        case CodeBinaryOperatorType.BooleanOr:
                            return (bool)Evaluate(binary.Left, thisObject) || (bool)Evaluate(binary.Right, thisObject);
                        case CodeBinaryOperatorType.ValueEquality:
                            return Equals(Evaluate(binary.Left, thisObject), Evaluate(binary.Right, thisObject));
                        case CodeBinaryOperatorType.GreaterThan:
                            return ((IComparable)Evaluate(binary.Left, thisObject)).CompareTo(Evaluate(binary.Right, thisObject)) > 0;
                    }

                    break;
            }

            throw new NotSupportedException(expression?.GetType().Name + " is not supported.");
        }

        private static Type FindType(string name) =>
            Type.GetType(name) ?? AppDomain.CurrentDomain.GetAssemblies().Select(a => a.GetType(name)).FirstOrDefault(t => t != null);

        private static MethodInfo FindMethod(Type type, string name, Type[] args, bool isStatic) =>
            type.GetMethods(BindingFlags.Public | (isStatic ? BindingFlags.Static : BindingFlags.Instance)).FirstOrDefault(m => m.Name == name
                && m.GetParameters().Length == args.Length && m.GetParameters().Select((p, i) => p.ParameterType.IsAssignableFrom(args[i])).All(ok => ok));
    }
}
