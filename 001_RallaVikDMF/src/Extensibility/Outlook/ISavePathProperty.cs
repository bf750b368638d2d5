/*
 * COM-imported save-path property of object type, internal name and value; InsertTagUtility reads
 * the first two.
 */
using System;

using System.Runtime.InteropServices;



namespace RallaVik.DMF.Extensibility.Outlook

{

    [ComImport]

    [Guid("ED35FA50-6564-46CE-A746-45344C2B4C19")]

    public interface ISavePathProperty

    {

        string ObjectType { get; set; }



        string InternalName { get; set; }



        string Value { get; set; }

    }

}
