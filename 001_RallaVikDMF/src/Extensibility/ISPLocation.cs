/*
 * COM-imported read-only location: list and web titles, path, name, and whether it is a folder.
 */
using System;

using System.Runtime.InteropServices;



namespace RallaVik.DMF.Extensibility

{

    [ComImport]

    [Guid("03613594-14B8-44F9-9D93-087CB7B2BB2F")]

    public interface ISPLocation

    {

        string ListTitle { get; }



        string WebTitle { get; }



        string Path { get; }



        string Name { get; }



        bool IsFolder { get; }

    }

}
