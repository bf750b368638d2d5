/*
 * An exception whose message is the localized no-matching-terms text.
 */
using System;
using RallaVik.DMF.Utilities;

namespace RallaVik.DMF.WPFExtensions
{
	class NoMatchingTermsException : Exception
	{
		public override string Message
		{
			get { return DMFUtilities.DMFLanguageCentre._NoMatchingTerms(); }
		}
	}
}
