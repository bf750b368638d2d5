namespace RallaVik.DMF.FileOperations
{
	using System;
	using System.Collections.Generic;
	using System.Xml;
	using DMFUtilities;
	using RallaVik.DMF.ServiceProxy;
	using RallaVik.DMF.ServiceTypes;
	using RallaVik.SharePoint.Types;

	/// <summary>
	/// Class holds information in regard to DuplicateChecker.
	/// </summary>
	public static class DuplicateChecker
	{

		/// <summary>
		/// Given a string round ID and the cloumn name for this ID returns a list of duplicate locations.
		/// </summary>
		/// <param name="list">The container where duplicates are being searched for.</param>
		/// <param name="serverurl">The url of the server.</param>
		/// <param name="idcolumn">The column of the round id.</param>
		/// <param name="id">String value of the round ID.</param>
		/// <param name="server"> The server.</param>
		/// <returns> List of duplicates.</returns>
		public static List<DuplicateLocation> CheckSearchDuplicatesWithID(ImvSpList list, string serverurl, string idcolumn, string id, Server server)
		{
			// On any failure the empty or partly filled list is returned, so a failure looks like
			// fewer or no duplicates.
			List<DuplicateLocation> duplicates = new List<DuplicateLocation>();

			try
			{
				XmlNode documents = null;
				XmlDocument xd = new XmlDocument();

				// Only the authority part of the list URL is passed here, while the other methods
				// pass the full list URL.
				DMFServiceClient svc = new DMFServiceClient(DMFStringProcessing.GetPathAuthority(list.ListUrl), server);
				if (server.isServer2010 != true)
				{
					// uses search scope - requires search property ManagedPropertyName
					string q = string.Format("SELECT \"FILENAME\", \"PATH\", \"SITENAME\" FROM Scope() WHERE \"scope\"='mvAllSites' AND  " + idcolumn + "='{0}' ", id?.Replace("'", "''"));
					documents = svc.searchSharePoint2(svc.Path, q, false, false);

					xd.LoadXml(documents.OuterXml);

					if (xd.SelectNodes("//PATH").Count > 0)
					{
						foreach (XmlNode nd in xd.SelectNodes("//PATH"))
						{
							if (!duplicates.Exists(p => p.ListPath == nd.InnerText.Substring(0, nd.InnerText.LastIndexOf('/'))))
							{
								duplicates.Add(new DuplicateLocation(nd.InnerText.Substring(0, nd.InnerText.LastIndexOf('/')), nd.InnerText.Substring(nd.InnerText.LastIndexOf('/') + 1)));
							}

						}
					}
				}
				else
				{
					// SharePoint 2010 takes keyword syntax with scope and property restrictions in
					// place of a SQL WHERE clause.
					string q = string.Format("SELECT \"FILENAME\", \"PATH\", \"SITENAME\" WHERE scope:\"mvAllSites\" AND -IsDocument:false AND  ( " + idcolumn + ":{0}) ", id);
					documents = svc.searchSharePoint2(svc.Path, q, false, false);

					xd.LoadXml(documents.OuterXml);

					if (xd.SelectNodes("//SearchData").Count > 0)
					{
						// Each SearchData element must hold FILENAME, SITENAME and PATH children;
						// a missing one throws and ends the loop through the catch.
						foreach (XmlNode nd in xd.SelectNodes("//SearchData"))
						{
							string file = nd.SelectSingleNode("FILENAME").InnerText;
							string siteName = nd.SelectSingleNode("SITENAME").InnerText;
							string path = nd.SelectSingleNode("PATH").InnerText.Substring(0, nd.SelectSingleNode("PATH").InnerText.LastIndexOf('/'));

							// Only one location per folder is kept, as in the other branch.
							if (!duplicates.Exists(p => p.ListPath == path))
							{
								duplicates.Add(new DuplicateLocation(path, file));
							}
						}
					}
				}
			}
			catch (Exception x)
			{
				Trace.WriteWarning("Error checking duplicates using search query. Server must be at least version 7.0.41.0, have a scope called mvAllSites and Managed Properties for MessageID and DMFFileHash. " + x);
			}

			return duplicates;
		}

		/// <summary>
		/// Given a hash returns a list of duplicate locations.
		/// </summary>
		/// <param name="list">The container where duplicates are being searched for.</param>
		/// <param name="serverurl">The url of the server.</param>
		/// <param name="hash">The hash.</param>
		/// <param name="server"> The server.</param>
		/// <returns> List of duplicates.</returns>
		public static List<DuplicateLocation> CheckSearchDuplicates(ImvSpList list, string serverurl, string hash, Server server)
		{
			List<DuplicateLocation> duplicates = new List<DuplicateLocation>();

			try
			{
				XmlNode documents = null;

				DMFServiceClient svc = new DMFServiceClient(list.ListUrl, server);

				if (server.isServer2010 != true)
				{
					// uses search scope - requires search property ManagedPropertyName
					string q = string.Format("SELECT \"FILENAME\", \"PATH\", \"SITENAME\" FROM Scope() WHERE \"scope\"='mvAllSites' AND  DMFFileHash='\"{0}\"' ", hash);
					documents = svc.searchSharePoint2(svc.Path, q, false, false);
				}
				else
				{
					// sharepoint 2010
					string q = string.Format("SELECT \"FILENAME\", \"PATH\", \"SITENAME\" WHERE scope:\"mvAllSites\" AND -IsDocument:false AND  ( DMFFileHash:{0}) ", hash);
					documents = svc.searchSharePoint2(svc.Path, q, false, false);
				}

				XmlDocument xd = new XmlDocument();


				xd.LoadXml(documents.OuterXml);

				if (xd.SelectNodes("//FILENAME").Count > 0)
				{
					foreach (XmlNode nd in xd.SelectNodes("//FILENAME"))
					{
						if (!duplicates.Exists(p => p.ListPath == nd.InnerText.Substring(0, nd.InnerText.IndexOf("/Forms")).TrimEnd(new char[] { '/' })))
						{
							duplicates.Add(new DuplicateLocation(nd.InnerText.Substring(0, nd.InnerText.IndexOf("/Forms")).TrimEnd(new char[] { '/' }), nd.InnerText));
						}
					}
				}
			}
			catch (Exception x)
			{
				Trace.WriteWarning("Error checking duplicates using search query. Server must be at least version 7.0.41.0, have a scope called mvAllSites and Managed Properties for MessageID and DMFFileHash. " + x);
			}

			return duplicates;
		}


		/// <summary>
		/// Check ID duplicates.
		/// </summary>
		/// <param name="weburl">The web url.</param>
		/// <param name="list">The list.</param>
		/// <param name="idcolumn">The id column.</param>
		/// <param name="id">The id.</param>
		/// <param name="server">The server.</param>
		/// <returns>ID duplicates.</returns>
		public static IDDuplicates CheckIDDuplicates(string weburl, ImvSpList list, string idcolumn, string id, Server server)
		{
			// Stays null when there are no matching rows or the call fails; callers must treat
			// null as no duplicates.
			IDDuplicates duplicates = null;

			try
			{
				XmlDocument xd = new XmlDocument();
				XmlNode dups = new DMFServiceClient(list.ListUrl, server).CheckDuplicateForColumn(weburl, list.Id.ToString(), idcolumn, id);
				if (dups != null)
				{
					// The rs and z prefixes resolve through the namespace manager from
					// StringUtils.GetNs.
					if (dups.SelectNodes("//rs:data/z:row", StringUtils.GetNs(xd)).Count > 0)
					{
						duplicates = new IDDuplicates(idcolumn, id);
					}

					foreach (XmlNode nd in dups.SelectNodes("//rs:data/z:row", StringUtils.GetNs(xd)))
					{
						// The text after the first '#' is kept, so "12;#report.pdf" gives
						// "report.pdf". A value with no '#' is kept whole, since IndexOf returns
						// -1.
						duplicates?.Files.Add(nd.Attributes?["ows_FileLeafRef"].Value.Substring(nd.Attributes["ows_FileLeafRef"].Value.IndexOf('#') + 1));
					}
				}
			}
			catch (Exception x)
			{
				Trace.WriteWarning("Error checking duplicates using list query. Server must be at least version 7.0.41.0. " + x);
			}

			return duplicates;
		}

		/// <summary>
		/// Check hash duplicates.
		/// </summary>
		/// <param name="weburl">The web url.</param>
		/// <param name="list">The list.</param>
		/// <param name="hash">Hash of the file.</param>
		/// <param name="server">The server.</param>
		/// <returns>Hash duplicates.</returns>
		public static HashDuplicates CheckHashDuplicates(string weburl, ImvSpList list, string hash, Server server)
		{
			// Stays null when there are no matching rows or the call fails.
			HashDuplicates duplicates = null;

			try
			{
				XmlDocument xd = new XmlDocument();
				XmlNode dups = new DMFServiceClient(list.ListUrl, server).CheckDuplicate(weburl, list.Id.ToString(), hash);
				if (dups != null)
				{
					if (dups.SelectNodes("//rs:data/z:row", StringUtils.GetNs(xd)).Count > 0)
					{
						duplicates = new HashDuplicates(hash);
					}

					foreach (XmlNode nd in dups.SelectNodes("//rs:data/z:row", StringUtils.GetNs(xd)))
					{
						duplicates?.Files.Add(nd.Attributes?["ows_FileLeafRef"].Value.Substring(nd.Attributes["ows_FileLeafRef"].Value.IndexOf('#') + 1));
					}
				}
			}
			catch (Exception x)
			{
				Trace.WriteWarning("Error checking duplicates using list query. Server must be at least version 7.0.41.0. " + x);
			}

			return duplicates;
		}
	}
}
