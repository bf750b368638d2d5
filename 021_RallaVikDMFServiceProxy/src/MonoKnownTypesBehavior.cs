using System;
using System.Collections.Generic;
using System.Runtime.Serialization;
using System.ServiceModel.Description;

namespace RallaVik.DMF.ServiceProxy
{
    /// <summary>
    /// Mono's WCF gives a synchronous operation's (and a callback's) serializers none of the operation's known
    /// types ([ServiceKnownType] on the contract or operation), so a derived type behind a base-typed member
    /// fails as "not expected". Its formatter takes the serializers from the operation's
    /// DataContractSerializerOperationBehavior when there is one (Mono adds none); this one gives them
    /// OperationDescription.KnownTypes, as WCF on Windows does.
    /// </summary>
    internal class MonoKnownTypesBehavior : DataContractSerializerOperationBehavior
    {
        private readonly OperationDescription _operation;

        private MonoKnownTypesBehavior(OperationDescription operation) : base(operation)
        {
            _operation = operation;
        }

        public static void Apply(ContractDescription contract)
        {
            foreach (OperationDescription op in contract.Operations)
            {
                if (op.Behaviors.Find<DataContractSerializerOperationBehavior>() == null)
                    op.Behaviors.Add(new MonoKnownTypesBehavior(op));
            }
        }

        public override XmlObjectSerializer CreateSerializer(Type type, string name, string ns, IList<Type> knownTypes) =>
            base.CreateSerializer(type, name, ns, _operation.KnownTypes);
    }
}
