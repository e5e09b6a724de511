Imports System.IO

''' <summary>
''' The commands' constructors read their bitmaps, cursors and resource strings by name; a
''' missing or misnamed resource table would break every one of them.
''' </summary>
Public Class ResourcesTests
    <Fact>
    Public Sub ImagesCursorsAndStringsLoadAsTheCommandsReadThem()
        Assert.NotNull(Support.ImageResources.buffer_g)
        Using strm As New MemoryStream(Support.ImageResources.Select_Rect_ET)
            Assert.NotNull(New Cursor(strm))
        End Using
        Assert.Equal("{" & EvdaToIds.SplitPoint & "}", My.Resources.nortenix_CmdSplitPoint_guid)
        Assert.Equal("CorrectData", My.Resources.CorrectData)
    End Sub

    Private Class EvdaToIds
        Public Const SplitPoint As String = "277b7671-b842-4576-aeef-ab55123e749e"
    End Class
End Class
