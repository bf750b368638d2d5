/*
 * Field results of a validate-and-update call that accepts several response shapes: results, value
 * and a nested ValidateUpdateListItem all lead to one list.
 */
using System.Collections.Generic;

namespace RallaVik.DMF.ServiceTypes.Rest {
    public class  ValidateUpdateListItemResults : RestObject, IResults<ValidateUpdateListItemField> {
        private List<ValidateUpdateListItemField> _results = new List<ValidateUpdateListItemField>();
        private ValidateUpdateListItemResults _validateUpdateListItem;

        /// <summary>
        /// A read returns the nested instance once one is set, otherwise this object itself.
        /// </summary>
        public ValidateUpdateListItemResults ValidateUpdateListItem {
            get => _validateUpdateListItem ?? this;
            set => _validateUpdateListItem = value;
        }

        /// <summary>
        /// Reads and writes go to the nested instance once it exists and to the local list before
        /// that, and a null is replaced by an empty list. Results assigned before the nested
        /// instance is set stay in the local list and are hidden afterwards.
        /// </summary>
        public List<ValidateUpdateListItemField> results {
            get => _validateUpdateListItem?.results ?? _results;
            set {
                if (_validateUpdateListItem == null) {
                    _results = value ?? new List<ValidateUpdateListItemField>();
                }
                else {
                    _validateUpdateListItem.results = value ?? new List<ValidateUpdateListItemField>();
                }
            }
        }

        public List<ValidateUpdateListItemField> value {
            get => results;
            set => results = value;
        }

    }
}
