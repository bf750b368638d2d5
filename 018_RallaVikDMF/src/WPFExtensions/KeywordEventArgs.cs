namespace RallaVik.DMF.WPFExtensions
{      
}
