using System.Runtime.InteropServices;

// The type library identity that the parts' embedded (NoPIA) copies of these contracts name.
[assembly: Guid("58ec1461-2129-4db5-8690-9b4d2f63a537")]
