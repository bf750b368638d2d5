using System;
using System.ComponentModel;
using System.Runtime.CompilerServices;
using System.Runtime.Serialization;

namespace RallaVik.DMF.WPFExtensions.Models
{
    /// <summary>
    /// Base of every tree view-model (TreeItemVM and the ServersVM root): change notification, the
    /// deserialization flag and the save-to-disk serialization.
    /// </summary>
    [DataContract(IsReference = true)]
    public class TreeItemBase : INotifyPropertyChanged
    {
        /// <summary>
        /// True for instances built by a constructor; while the serializer fills an instance it is
        /// false until every member has been read.
        /// </summary>
        [IgnoreDataMember]
        protected bool IsDeserialized = true;

        public event PropertyChangedEventHandler PropertyChanged;

        protected virtual void OnPropertyChanged([CallerMemberName] string propertyName = null)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }

        /// <summary>Runs the action once; tree items have no remote operation of their own to retry.</summary>
        public void Retry(Action VoidExecutioner)
        {
            VoidExecutioner?.Invoke();
        }

        /// <summary>Drops what must not be saved (links upwards, visual items) before serializing.</summary>
        protected virtual void PrepForDiskSave()
        {
        }

        public virtual string SerializeForDiskSave()
        {
            return SerializeForDiskSave(this);
        }

        protected static string SerializeForDiskSave(TreeItemBase item)
        {
            item.PrepForDiskSave();
            return DMFUtilities.Serializer.DataContractSerialize(item);
        }

        protected static void PrepVmForDiskSave(TreeItemBase item)
        {
            item?.PrepForDiskSave();
        }

        [OnDeserializing]
        private void OnDeserializing(StreamingContext context)
        {
            IsDeserialized = false;
        }

        [OnDeserialized]
        private void OnDeserialized(StreamingContext context)
        {
            IsDeserialized = true;
        }
    }
}
