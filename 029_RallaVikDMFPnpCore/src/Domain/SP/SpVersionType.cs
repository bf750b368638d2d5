namespace RallaVik.DMF.PnpCore.Domain.SP
{
    public enum SpVersionType
    {
        /// <summary>
        /// Numbered in release order, so SPOnline has the highest value.
        /// </summary>
        SP2013 = 1, // SP2013 Enterprise CSOM
        SP2016 = 2, // SP2016 Enterprise CSOM
        SP2019 = 3, // SP2019 Enterprise CSOM
        SPOnline = 4 // SP Online CSOM
    }
}
