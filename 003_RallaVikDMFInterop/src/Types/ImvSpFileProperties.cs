/*
 * Indexed collection of file properties with Add, Remove and Count. Its public GetEnumerator lets
 * foreach run over it.
 */
using System.Collections.Generic;
using System.Collections;

namespace RallaVik.DMF.Interop.Types
{
    public interface ImvSpFileProperties
    {
        void Add(miveRenFileProperty newProp);
        int Count { get; }
        IEnumerator GetEnumerator();
        void Remove(miveRenFileProperty newProp);
        miveRenFileProperty this[int index] { get; }
    }
}
