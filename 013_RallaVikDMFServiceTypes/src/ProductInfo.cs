/*
 * Serializable name and version pair describing one product.
 */
using System;

namespace RallaVik.DMF.ServiceTypes
{
    [Serializable]
    public class ProductInfo
    {
        public string Name { get; set; }
        public string Version { get; set; }
    }
}
