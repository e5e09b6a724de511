Namespace Support
''' <summary>
''' Shows the current edit layer, the spatial references, the counts of graphics by type and the
''' conversion choices that the graphics-to-shapes command fills in. OK closes it.
''' </summary>
Friend Class LayerInfoForm

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

End Class
End Namespace
