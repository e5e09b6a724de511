Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Carto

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

    ''' <summary>
    ''' The form keeps no map once it is closed.
    ''' </summary>
    Private Overloads Sub OnFormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs)
        m_pMxDoc = Nothing
        m_pApp = Nothing
    End Sub

    ''' <summary>
    ''' The focus map of the document handed in, else of the application handed in, else of
    ''' MapSession's application.
    ''' </summary>
    Private Function FocusMap() As IMap
        Dim pDoc As IMxDocument = m_pMxDoc
        If pDoc Is Nothing AndAlso m_pApp IsNot Nothing Then pDoc = CType(m_pApp.Document, IMxDocument)
        If pDoc Is Nothing AndAlso MapSession.MxApplication IsNot Nothing Then pDoc = CType(CType(MapSession.MxApplication, IApplication).Document, IMxDocument)
        If pDoc Is Nothing Then Return Nothing
        Return pDoc.FocusMap
    End Function

    ''' <summary>
    ''' A layer box lists the feature layers of the focus map when it opens. What was typed stays.
    ''' </summary>
    Private Sub LayerBox_DropDown(ByVal sender As Object, ByVal e As EventArgs) Handles LayerCombo.DropDown, cboLayer.DropDown, _
            cboTarget.DropDown, cboQLayer.DropDown, cboEChsDataLayer.DropDown, cmbSearchLayer.DropDown, InputLayerBox.DropDown, _
            TargetLayerBox.DropDown, DestLayerInput.DropDown, LayerName.DropDown, TextBox_TileLayerName.DropDown, _
            axTextBoxLayer.DropDown, ET_Search_Centre.DropDown
        Dim box As ComboBox = CType(sender, ComboBox)
        Dim sText As String = box.Text
        Dim pMap As IMap = FocusMap()
        box.Items.Clear()
        If Not pMap Is Nothing Then
            For i As Integer = 0 To pMap.LayerCount - 1
                If TypeOf pMap.Layer(i) Is IFeatureLayer Then box.Items.Add(pMap.Layer(i).Name)
            Next
        End If
        box.Text = sText
    End Sub

    ''' <summary>
    ''' A field box lists the fields of the layer named in the layer box beside it when it opens.
    ''' </summary>
    Private Sub FieldBox_DropDown(ByVal sender As Object, ByVal e As EventArgs) Handles cboField.DropDown, cboSureField.DropDown, FieldName.DropDown
        Dim box As ComboBox = CType(sender, ComboBox)
        Dim layerBox As ComboBox = LayerName
        If box Is cboField Then layerBox = cboLayer
        If box Is cboSureField Then layerBox = cboTarget
        Dim sText As String = box.Text
        Dim pMap As IMap = FocusMap()
        box.Items.Clear()
        If Not pMap Is Nothing Then
            For i As Integer = 0 To pMap.LayerCount - 1
                If TypeOf pMap.Layer(i) Is IFeatureLayer AndAlso pMap.Layer(i).Name = Trim(layerBox.Text) Then
                    Dim pFields As ESRI.ArcGIS.Geodatabase.IFields = CType(pMap.Layer(i), IFeatureLayer).FeatureClass.Fields
                    For j As Integer = 0 To pFields.FieldCount - 1
                        box.Items.Add(pFields.Field(j).Name)
                    Next
                    Exit For
                End If
            Next
        End If
        box.Text = sText
    End Sub

    ''' <summary>
    ''' The label names the search layer chosen above it.
    ''' </summary>
    Private Sub cmbSearchLayer_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles cmbSearchLayer.TextChanged
        lblSearchLayer.Text = cmbSearchLayer.Text
    End Sub

End Class
End Namespace
