/*
 * COM-imported mail property: display name and property name, plus an Equals member for comparing
 * entries.
 */
using System;

using System.Runtime.InteropServices;



namespace RallaVik.DMF.Extensibility.Outlook

{

	[ComImport]

	[Guid("38B96257-AAEE-4F38-ADCE-1704AA2B7034")]

    public interface IExpressionProperty

	{

		string DisplayName { get; set; }



		string PropertyName { get; set; }



        bool Equals(object obj);

	}

}
