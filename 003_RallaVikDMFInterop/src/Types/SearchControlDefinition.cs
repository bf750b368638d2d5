/*
 * Mutable wrapper around a string-valued ServiceTypes.SearchControlDefinition. Unlike the other
 * interop types, its constructor creates the inner definition itself, so a caller can make one
 * with new and fill it in. Every property and method forwards to that inner object, and the class
 * carries no COM interface attributes.
 */
using System;
using RallaVik.DMF.ServiceTypes;
using System.Diagnostics.Contracts;

namespace RallaVik.DMF.Interop.Types
{
    public class SearchControlDefinition : ProxyObject
    {
        /// <summary>
        /// Starts with a fresh inner definition, so properties can be set straight after
        /// construction.
        /// </summary>
        public SearchControlDefinition() : base(new ServiceTypes.SearchControlDefinition<string>()) { }

        /// <summary>
        /// Internal, so code in this assembly can reach the inner definition directly.
        /// </summary>
        internal ServiceTypes.SearchControlDefinition<string> Object => Unwrap<ServiceTypes.SearchControlDefinition<string>>();

        #region Properties

        public string Value
        {
            get
            {
                return Object.Value;
            }
            set
            {
                Object.Value = value;
            }
        }

        public string DisplayName
        {
            get
            {
                return Object.DisplayName;
            }
            set
            {
                Object.DisplayName = value;
            }
        }

        public bool HasValue()
        {
            return Object.HasValue();
        }

        public string MatchType
        {
            get
            {
                return Object.MatchType;
            }
            set
            {
                Object.MatchType = value;
            }
        }

        public string Name
        {
            get
            {
                return Object.Name;
            }
            set
            {
                Object.Name = value;
            }
        }

        /// <summary>
        /// Reset and SetDefaultValue change the inner definition in place; the wrapper keeps no
        /// state of its own.
        /// </summary>
        public void Reset()
        {
            Object.Reset();
        }

        public string SearchPredicate
        {
            get
            {
                return Object.SearchPredicate;
            }
            set
            {
                Object.SearchPredicate = value;
            }
        }

        public void SetDefaultValue(string value)
        {
            Object.SetDefaultValue(value);
        }

        public string Type
        {
            get
            {
                return Object.Type;
            }
            set
            {
                Object.Type = value;
            }
        }

        public string ValueToString()
        {
            return Object.ValueToString();
        }       

        #endregion
    }
}
