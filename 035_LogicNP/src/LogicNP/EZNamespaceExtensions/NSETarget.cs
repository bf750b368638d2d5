/*
 * Numbers eight target locations 0 to 7 in declaration order.
 */
namespace LogicNP.EZNamespaceExtensions
{
	public enum NSETarget
	{
		MyComputer, 
		Desktop,
		ControlPanel, 
		NetworkNeighborhood,
		NetworkNeighborhoodEntireNetwork,
		RemoteComputer,
		FileSystemFolder,
		ProtocolHandler
	}
}
