' Declares an empty class exposed to COM under a fixed ProgId.
Imports System.Runtime.InteropServices

<ProgId("DMFOverwriteManager_NET.DMFOverwriteManager")>
Public Class DMFOverwriteManager

End Class
