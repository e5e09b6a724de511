Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework

Namespace Support
''' <summary>
''' Layer picker. The caller passes in the map document and the host application, and these can't be
''' read back from outside.
''' </summary>
Friend Class LayerSelectionForm2

    Dim m_pApp As IApplication
    Dim m_pMxDoc As IMxDocument

    Public Sub New()

        MyBase.New()

        ' この呼び出しは、Windows フォーム デザイナで必要です。
        InitializeComponent()

        AddHandler Me.FormClosed, AddressOf OnFormClosed

    End Sub


    Public WriteOnly Property MapDocument() As ESRI.ArcGIS.ArcMapUI.IMxDocument
        Set(ByVal Value As ESRI.ArcGIS.ArcMapUI.IMxDocument)
            m_pMxDoc = Value
        End Set
    End Property

    Public WriteOnly Property Application() As ESRI.ArcGIS.Framework.IApplication
        Set(ByVal Value As ESRI.ArcGIS.Framework.IApplication)
            m_pApp = Value
        End Set
    End Property


End Class
End Namespace
