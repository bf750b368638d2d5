Imports WISDOMDMFWrapper.WISDOMDMFWrapper

Namespace Wrapper
    ''' <summary>
    ''' 026's COM class as the PDF reader's plug-in broker reaches it: created by its ProgId, called late-bound.
    ''' </summary>
    Public Class WrapperTests
        <Fact>
        Public Sub CreateObject_ByProgId_MakesTheWrapper()
            Dim wrapper = CreateObject("WISDOMDMFWrapper.DMFWrapper")

            Assert.IsType(Of DMFWrapper)(wrapper)
            Assert.IsAssignableFrom(Of WISDOMDMFWrap)(wrapper)
        End Sub

        ''' <summary>
        ''' Without a local service the lookup fails; the error is traced and the blank path set for the
        ''' blank URL stands (takes about 35 s of connection attempts).
        ''' </summary>
        <Fact>
        Public Sub EnsureUncPath_WithoutALocalService_GivesABlankPathForABlankUrl()
            Dim wrapper = CreateObject("WISDOMDMFWrapper.DMFWrapper")

            Dim uncPath = "\\server\previous"
            wrapper.EnsureUncPath("", uncPath)

            Assert.Equal(String.Empty, uncPath)
        End Sub
    End Class
End Namespace
