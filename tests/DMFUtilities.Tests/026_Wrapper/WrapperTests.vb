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
        ''' A blank URL gives a blank path at once, without a lookup through the local service.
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
