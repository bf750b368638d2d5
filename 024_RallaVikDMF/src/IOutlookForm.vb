' Declares an empty COM-visible marker interface with a fixed interface identifier.
Imports System.Runtime.InteropServices

<Guid("a998b672-fb73-4af0-9c0b-37e937a8ea1d"), ComVisible(True)>
Public Interface IOutlookForm

End Interface
