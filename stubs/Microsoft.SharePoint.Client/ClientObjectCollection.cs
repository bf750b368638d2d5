// Stand-in for Microsoft.SharePoint.Client.ClientObjectCollection<T> (SharePoint CSOM, not served here).
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Linq.Expressions;

namespace Microsoft.SharePoint.Client
{
    public class ClientObjectCollection<T> : ClientObject, IQueryable<T> where T : ClientObject
    {
        internal readonly List<T> Items = new List<T>();

        public ClientObjectCollection(ClientRuntimeContext context) : base(context)
        {
        }

        public int Count => Items.Count;

        public T this[int index] => Items[index];

        public IQueryable<T> Include(params Expression<Func<T, object>>[] retrievals)
        {
            return Items.AsQueryable();
        }

        public IQueryable<T> IncludeWithDefaultProperties(params Expression<Func<T, object>>[] retrievals)
        {
            return Items.AsQueryable();
        }

        internal T AddItem(T item)
        {
            item.Parent = Items;
            if (item.Context == null)
            {
                item.Context = Context;
            }
            Items.Add(item);
            return item;
        }

        public IEnumerator<T> GetEnumerator() => Items.GetEnumerator();

        IEnumerator IEnumerable.GetEnumerator() => Items.GetEnumerator();

        Type IQueryable.ElementType => typeof(T);

        Expression IQueryable.Expression => Items.AsQueryable().Expression;

        IQueryProvider IQueryable.Provider => Items.AsQueryable().Provider;
    }
}
