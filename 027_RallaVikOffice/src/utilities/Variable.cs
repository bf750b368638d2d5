using System;
using System.Collections;
using Microsoft.Office.Interop.Word;
using System.Runtime.InteropServices;


namespace rallavik.office.utilities
{
    /// <summary>
    /// A variable class, use to represent name-value pairs in word document.
    /// </summary>
    public class Variable
    {
        private Microsoft.Office.Interop.Word.Variable variable;


        /// <summary>
        /// Constructor.
        /// </summary>
        /// <param name="_variable">The native Word variable to initialise from.</param>
        public Variable(Microsoft.Office.Interop.Word.Variable _variable)
        {
            // The Word variable is held as-is and nothing is read up front, so each property goes
            // to Word on every access.
            this.variable = _variable;
        }


        /// <summary>
        /// Gets the name of the variable.
        /// </summary>
        public string Name
        {
            get { return variable.Name; }
        }


        /// <summary>
        /// Gets the index of the variable.
        /// </summary>
        public int Index
        {
            get { return variable.Index; }
        }


        /// <summary>
        /// Gets the parent of the variable.
        /// </summary>
        public object Parent
        {
            get { return variable.Parent; }
        }


        /// <summary>
        /// Gets or sets the value of the variable.
        /// </summary>
        public string Value
        {
            get
            {
                try
                {
                    // The ToString function sometimes throws COM exceptions when we try to use it here.
                    return Convert.ToString(variable.Value);
                }
                catch (COMException e)
                {
                    // Ignore these COM exceptions.
                    if (e.Message.Contains("Error HRESULT E_FAIL has been returned from a call to a COM component."))
                        return string.Empty;

                    // Any other COM error goes back to the caller.
                    throw;
                }
            }
            // The string is passed straight to Word, and what Word does with null or empty is up
            // to Word.
            set { variable.Value = value; }
        }


        /// <summary>
        /// Gets the applicatio object.
        /// </summary>
        public Microsoft.Office.Interop.Word.Application Application
        {
            get { return variable.Application; }
        }


        /// <summary>
        /// Gets the creator code of the variable collection.
        /// </summary>
        public int Creator
        {
            get { return variable.Creator; }
        }
    }


    /// <summary>
    /// A collection of variables (name-value pairs).
    /// </summary>
    public class Variables : System.Collections.Generic.IEnumerable<Variable>
    {
        private Microsoft.Office.Interop.Word.Variables variables;


        #region Constructor
        /// <summary>
        /// Constructor for create from a base variable collection.
        /// </summary>
        /// <param name="_variables">Word native variables collection.</param>
        public Variables(Microsoft.Office.Interop.Word.Variables _variables)
        {
            // A null collection is not rejected here; the first member call on it throws.
            variables = _variables;
        }
        #endregion
        #region Properties
        /// <summary>
        /// Gets the Word Application object.
        /// </summary>
        public Microsoft.Office.Interop.Word.Application Application
        {
            get { return variables.Application; }
        }


        /// <summary>
        /// Gets the number of variables.
        /// </summary>
        public int Count
        {
            get { return variables.Count; }
        }


        /// <summary>
        /// Gets the creator code of this variable collection.
        /// </summary>
        public int Creator
        {
            get { return variables.Creator; }
        }


        /// <summary>
        /// Gets the Parent of this variable collection.
        /// </summary>
        public object Parent
        {
            get { return variables.Parent; }
        }
        #endregion
        #region IEnumerable Members


        /// <summary>
        /// Gets the enumerator for this object.
        /// </summary>
        /// <returns>An enumerator over the wrapped variables.</returns>
        public System.Collections.Generic.IEnumerator<Variable> GetEnumerator()
        {
            // A new wrapper is made on every pass, so repeated enumeration never yields the same
            // wrapper instances.
            foreach (Microsoft.Office.Interop.Word.Variable vbl in variables)
            {
                yield return new Variable(vbl);
            }
        }
        #endregion
        #region System.Collections.Generic Interface Implementations


        /// <summary>
        /// Gets the enumerator for this object.
        /// </summary>
        /// <returns>An enumerator over the wrapped variables.</returns>
        System.Collections.Generic.IEnumerator<Variable> System.Collections.Generic.IEnumerable<Variable>.GetEnumerator()
        {
            foreach (Microsoft.Office.Interop.Word.Variable vbl in variables)
            {
                yield return new Variable(vbl);
            }
        }


        /// <summary>
        /// Gets the enumerator for this object.
        /// </summary>
        /// <returns>An enumerator over the wrapped variables.</returns>
        IEnumerator IEnumerable.GetEnumerator()
        {
            foreach (Microsoft.Office.Interop.Word.Variable vbl in variables)
            {
                yield return new Variable(vbl);
            }
        }
        #endregion
    }
}
