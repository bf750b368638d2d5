/*
 * Names two access modes: Read is 0 and Write is 1.
 */
namespace LogicNP.EZNamespaceExtensions
{
	public enum StreamAccessMode
	{
		Read, Write
	}
}
