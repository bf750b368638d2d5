/*
 * Caches web details per web URL, fetched from the DMF service and deserialized into the web
 * class. GetWeb removes the key and throws a CacheException when the loader returns null. The
 * loader returns null for any exception during the call or during deserialization. The web class
 * maps the reply's XML attributes onto properties through XmlSerializer.
 */
using System;
using System.Xml;
using System.Xml.Serialization;
using System.Runtime.Caching;

using RallaVik.DMF.ServiceTypes;
using RallaVik.DMF.Cache;

namespace RallaVik.DMF.ServiceProxy.Cache
{
	public class WebCache : CacheBase
	{
        #region Construction

        public WebCache()
        {
        }
        
        #endregion

        /// <summary>
        /// No policy is set against the cached item in AddOrGetExisting method
        /// </summary>
        protected override CacheItemPolicy GetDefaultCacheItemPolicy()
        {
            return new CacheItemPolicy() { SlidingExpiration = TimeSpan.FromMinutes(5) };
        }

        public web GetWeb(string webUrl, Server server)
        {
			web w =
                this.AddOrGetExisting<web>(
                    webUrl,
                    () => GetWebFromService(webUrl, server),
                    null
                );

            if (w == null) 
            {
                Remove(webUrl);

                throw new CacheException("Failed to get web at " + webUrl);
            }
            return w;
        }

        /// <summary>
        /// Retrieves web objects from a Service
        /// </summary>
        static private web GetWebFromService(string webUrl, Server server)
        {
            try
            {
                DMFServiceClient client = new DMFServiceClient(webUrl, server);
                return web.create(client.GetWebDetails(webUrl));
            }
            catch
            {
                // No caching if service cannot be reached
                return null;
            }
        }
	}

	public class web
	{
		public static web create(XmlNode n)
		{
			XmlSerializer serializer = new XmlSerializer(typeof(web));

			// Removes the xmlns attribute so the element matches the serializer, which expects a
			// root element named web with no namespace.
			n.Attributes.Remove(n.Attributes["xmlns"]);

			XmlNodeReader reader = new XmlNodeReader(n);

			return (web)serializer.Deserialize(reader);
		}

		[XmlAttribute]
		public string siteaddress { get; set; }
		[XmlAttribute]
		public string serverurl { get; set; }
		[XmlAttribute]
		public string Externalserver { get; set; }
		[XmlAttribute]
		public string webid { get; set; }
		[XmlAttribute]
		public string nicesitename { get; set; }
		/// <summary>
		/// Deserialization throws if these attributes are present but are not a valid integer or
		/// boolean, and GetWebFromService turns that into null.
		/// </summary>
		[XmlAttribute]
		public int children { get; set; }
		[XmlAttribute]
		public bool inheritspermissions { get; set; }
		public web() { }
	}
}
