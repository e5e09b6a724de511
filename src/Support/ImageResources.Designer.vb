Option Strict On
Option Explicit On


Namespace Support
    
    '''<summary>
    '''  創建強型別資源類別用於尋找已當地語系化的字串等等。
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "2.0.0.0"), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module ImageResources
        
        Private resourceMan As Global.System.Resources.ResourceManager
        
        Private resourceCulture As Global.System.Globalization.CultureInfo
        
        '''<summary>
        '''  傳回這個類別使用的快取的 ResourceManager 執行個體。
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("ETGeoWizards.Properties.ETGeoWizardsLangRes", GetType(ImageResources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property
        
        '''<summary>
        '''  覆寫目前執行緒的 CurrentUICulture 屬性，對象是所有
        '''  使用這個強型別資源類別的資源查閱。
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property
        
        '''<summary>
        '''  查詢類似 (Bitmap) 的 System.Drawing.Bitmap 型別的當地語系化資源。
        '''</summary>
        Friend ReadOnly Property Minus90Icon() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("_90minus-1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 (Bitmap) 的 System.Drawing.Bitmap 型別的當地語系化資源。
        '''</summary>
        Friend ReadOnly Property Plus90Icon() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("_90plus-1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 (Bitmap) 的 System.Drawing.Bitmap 型別的當地語系化資源。
        '''</summary>
        Friend ReadOnly Property ang_NA() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ang_NA", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 (Bitmap) 的 System.Drawing.Bitmap 型別的當地語系化資源。
        '''</summary>
        Friend ReadOnly Property ang_polar() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ang_polar", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 (Bitmap) 的 System.Drawing.Bitmap 型別的當地語系化資源。
        '''</summary>
        Friend ReadOnly Property ang_QB() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ang_QB", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 (Bitmap) 的 System.Drawing.Bitmap 型別的當地語系化資源。
        '''</summary>
        Friend ReadOnly Property ang_SA() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ang_SA", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 (Bitmap) 的 System.Drawing.Bitmap 型別的當地語系化資源。
        '''</summary>
        Friend ReadOnly Property array_big2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("array_big2", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 (Bitmap) 的 System.Drawing.Bitmap 型別的當地語系化資源。
        '''</summary>
        Friend ReadOnly Property array_rectangular() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("array_rectangular", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 (Bitmap) 的 System.Drawing.Bitmap 型別的當地語系化資源。
        '''</summary>
        Friend ReadOnly Property arrow1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("arrow1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 (Bitmap) 的 System.Drawing.Bitmap 型別的當地語系化資源。
        '''</summary>
        Friend ReadOnly Property b_circle_g1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("b-circle-g-1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 (Bitmap) 的 System.Drawing.Bitmap 型別的當地語系化資源。
        '''</summary>
        Friend ReadOnly Property b_rect_g1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("b-rect-g-1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 (Bitmap) 的 System.Drawing.Bitmap 型別的當地語系化資源。
        '''</summary>
        Friend ReadOnly Property bezier7() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("bezier7", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 (Bitmap) 的 System.Drawing.Bitmap 型別的當地語系化資源。
        '''</summary>
        Friend ReadOnly Property bSpline7() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("bSpline7", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 (Bitmap) 的 System.Drawing.Bitmap 型別的當地語系化資源。
        '''</summary>
        Friend ReadOnly Property buffer_g() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("buffer_g", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 (Bitmap) 的 System.Drawing.Bitmap 型別的當地語系化資源。
        '''</summary>
        Friend ReadOnly Property centroids() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("centroids", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 (Bitmap) 的 System.Drawing.Bitmap 型別的當地語系化資源。
        '''</summary>
        Friend ReadOnly Property chamfer_all() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("chamfer_all", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 (Bitmap) 的 System.Drawing.Bitmap 型別的當地語系化資源。
        '''</summary>
        Friend ReadOnly Property chamfer_single() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("chamfer_single", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 (Bitmap) 的 System.Drawing.Bitmap 型別的當地語系化資源。
        '''</summary>
        Friend ReadOnly Property circ_segment() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("circ_segment", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 (Bitmap) 的 System.Drawing.Bitmap 型別的當地語系化資源。
        '''</summary>
        Friend ReadOnly Property circle_donut1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("circle_donut1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 (Bitmap) 的 System.Drawing.Bitmap 型別的當地語系化資源。
        '''</summary>
        Friend ReadOnly Property circle_poly1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("circle_poly1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 (Bitmap) 的 System.Drawing.Bitmap 型別的當地語系化資源。
        '''</summary>
        Friend ReadOnly Property clean_overlaps1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("clean_overlaps1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 (Bitmap) 的 System.Drawing.Bitmap 型別的當地語系化資源。
        '''</summary>
        Friend ReadOnly Property CleanDangles() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("CleanDangles", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 (Bitmap) 的 System.Drawing.Bitmap 型別的當地語系化資源。
        '''</summary>
        Friend ReadOnly Property CleanDangles1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("CleanDangles1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 (Bitmap) 的 System.Drawing.Bitmap 型別的當地語系化資源。
        '''</summary>
        Friend ReadOnly Property cogofields_1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("cogofields-1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 (Bitmap) 的 System.Drawing.Bitmap 型別的當地語系化資源。
        '''</summary>
        Friend ReadOnly Property cogoInverse_1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("cogoInverse-1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 (Bitmap) 的 System.Drawing.Bitmap 型別的當地語系化資源。
        '''</summary>
        Friend ReadOnly Property cogoSetStartPoint_1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("cogoSetStartPoint-1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 (Bitmap) 的 System.Drawing.Bitmap 型別的當地語系化資源。
        '''</summary>
        Friend ReadOnly Property cogoStart_2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("cogoStart-2", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 (Bitmap) 的 System.Drawing.Bitmap 型別的當地語系化資源。
        '''</summary>
        Friend ReadOnly Property comp1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("comp1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 (Bitmap) 的 System.Drawing.Bitmap 型別的當地語系化資源。
        '''</summary>
        Friend ReadOnly Property convex_g2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("convex_g2", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 (Bitmap) 的 System.Drawing.Bitmap 型別的當地語系化資源。
        '''</summary>
        Friend ReadOnly Property copy_traverse() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("copy_traverse", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 (Bitmap) 的 System.Drawing.Bitmap 型別的當地語系化資源。
        '''</summary>
        Friend ReadOnly Property CopyFromLayer() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("CopyFromLayer", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 (Bitmap) 的 System.Drawing.Bitmap 型別的當地語系化資源。
        '''</summary>
        Friend ReadOnly Property copyShapes2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("copyShapes2", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 (Cursor) 的 System.Byte[] 型別的當地語系化資源。
        '''</summary>
        Friend ReadOnly Property CROSS02() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("CROSS02", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 (Bitmap) 的 System.Drawing.Bitmap 型別的當地語系化資源。
        '''</summary>
        Friend ReadOnly Property cut_polygon() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("cut_polygon", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 (Bitmap) 的 System.Drawing.Bitmap 型別的當地語系化資源。
        '''</summary>
        Friend ReadOnly Property delete_dup_points() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("delete_dup_points", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 (Bitmap) 的 System.Drawing.Bitmap 型別的當地語系化資源。
        '''</summary>
        Friend ReadOnly Property delete_vertices1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("delete_vertices1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 (Bitmap) 的 System.Drawing.Bitmap 型別的當地語系化資源。
        '''</summary>
        Friend ReadOnly Property delete1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("delete1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 (Bitmap) 的 System.Drawing.Bitmap 型別的當地語系化資源。
        '''</summary>
        Friend ReadOnly Property densify_angle7() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("densify_angle7", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 (Bitmap) 的 System.Drawing.Bitmap 型別的當地語系化資源。
        '''</summary>
        Friend ReadOnly Property densify7() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("densify7", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 (Bitmap) 的 System.Drawing.Bitmap 型別的當地語系化資源。
        '''</summary>
        Friend ReadOnly Property down() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("down", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 (Bitmap) 的 System.Drawing.Bitmap 型別的當地語系化資源。
        '''</summary>
        Friend ReadOnly Property down_checked() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("down_checked", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 (Bitmap) 的 System.Drawing.Bitmap 型別的當地語系化資源。
        '''</summary>
        Friend ReadOnly Property draw_dup_points() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("draw_dup_points", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 (Bitmap) 的 System.Drawing.Bitmap 型別的當地語系化資源。
        '''</summary>
        Friend ReadOnly Property draw_gaps2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("draw_gaps2", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 (Bitmap) 的 System.Drawing.Bitmap 型別的當地語系化資源。
        '''</summary>
        Friend ReadOnly Property draw_overlaps1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("draw_overlaps1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 (Bitmap) 的 System.Drawing.Bitmap 型別的當地語系化資源。
        '''</summary>
        Friend ReadOnly Property draw_polygon1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("draw_polygon1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 (Bitmap) 的 System.Drawing.Bitmap 型別的當地語系化資源。
        '''</summary>
        Friend ReadOnly Property draw_spline1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("draw_spline1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 (Bitmap) 的 System.Drawing.Bitmap 型別的當地語系化資源。
        '''</summary>
        Friend ReadOnly Property draw_vertices1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("draw_vertices1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 (Bitmap) 的 System.Drawing.Bitmap 型別的當地語系化資源。
        '''</summary>
        Friend ReadOnly Property drawNaNs() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("drawNaNs", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 (Bitmap) 的 System.Drawing.Bitmap 型別的當地語系化資源。
        '''</summary>
        Friend ReadOnly Property drawPl2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("drawPl2", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 (Bitmap) 的 System.Drawing.Bitmap 型別的當地語系化資源。
        '''</summary>
        Friend ReadOnly Property drop_att() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("drop_att", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 (Bitmap) 的 System.Drawing.Bitmap 型別的當地語系化資源。
        '''</summary>
        Friend ReadOnly Property dupPolylines1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("dupPolylines1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 (Bitmap) 的 System.Drawing.Bitmap 型別的當地語系化資源。
        '''</summary>
        Friend ReadOnly Property eacircle_g1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("eacircle-g-1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 (Bitmap) 的 System.Drawing.Bitmap 型別的當地語系化資源。
        '''</summary>
        Friend ReadOnly Property edit1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("edit1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 (Bitmap) 的 System.Drawing.Bitmap 型別的當地語系化資源。
        '''</summary>
        Friend ReadOnly Property env_g1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("env_g-1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 (Bitmap) 的 System.Drawing.Bitmap 型別的當地語系化資源。
        '''</summary>
        Friend ReadOnly Property nortenix_cp1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("nortenix_cp-1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 (Bitmap) 的 System.Drawing.Bitmap 型別的當地語系化資源。
        '''</summary>
        Friend ReadOnly Property nortenix_settings() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("nortenix_settings", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 (Bitmap) 的 System.Drawing.Bitmap 型別的當地語系化資源。
        '''</summary>
        Friend ReadOnly Property etst_logo_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("etst_logo_small", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 (Bitmap) 的 System.Drawing.Bitmap 型別的當地語系化資源。
        '''</summary>
        Friend ReadOnly Property explode1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("explode1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 (Bitmap) 的 System.Drawing.Bitmap 型別的當地語系化資源。
        '''</summary>
        Friend ReadOnly Property export3() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("export3", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 (Bitmap) 的 System.Drawing.Bitmap 型別的當地語系化資源。
        '''</summary>
        Friend ReadOnly Property extend1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("extend1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 (Bitmap) 的 System.Drawing.Bitmap 型別的當地語系化資源。
        '''</summary>
        Friend ReadOnly Property f_g2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("f-g-2", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 (Bitmap) 的 System.Drawing.Bitmap 型別的當地語系化資源。
        '''</summary>
        Friend ReadOnly Property fill_gaps2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("fill_gaps2", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 (Bitmap) 的 System.Drawing.Bitmap 型別的當地語系化資源。
        '''</summary>
        Friend ReadOnly Property fillet_all() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("fillet_all", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 (Bitmap) 的 System.Drawing.Bitmap 型別的當地語系化資源。
        '''</summary>
        Friend ReadOnly Property fillet_single2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("fillet_single2", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 (Bitmap) 的 System.Drawing.Bitmap 型別的當地語系化資源。
        '''</summary>
        Friend ReadOnly Property flip1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("flip1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 (Bitmap) 的 System.Drawing.Bitmap 型別的當地語系化資源。
        '''</summary>
        Friend ReadOnly Property from_left() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("from_left", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 (Bitmap) 的 System.Drawing.Bitmap 型別的當地語系化資源。
        '''</summary>
        Friend ReadOnly Property from_left_checked() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("from_left_checked", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 (Bitmap) 的 System.Drawing.Bitmap 型別的當地語系化資源。
        '''</summary>
        Friend ReadOnly Property from_right() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("from_right", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 (Bitmap) 的 System.Drawing.Bitmap 型別的當地語系化資源。
        '''</summary>
        Friend ReadOnly Property from_right_checked() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("from_right_checked", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 (Bitmap) 的 System.Drawing.Bitmap 型別的當地語系化資源。
        '''</summary>
        Friend ReadOnly Property generalize7() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("generalize7", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 (Bitmap) 的 System.Drawing.Bitmap 型別的當地語系化資源。
        '''</summary>
        Friend ReadOnly Property import3() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("import3", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 (Bitmap) 的 System.Drawing.Bitmap 型別的當地語系化資源。
        '''</summary>
        Friend ReadOnly Property insert_Vertex2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("insert_Vertex2", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 (Bitmap) 的 System.Drawing.Bitmap 型別的當地語系化資源。
        '''</summary>
        Friend ReadOnly Property intersect2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("intersect2", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 (Bitmap) 的 System.Drawing.Bitmap 型別的當地語系化資源。
        '''</summary>
        Friend ReadOnly Property logo16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("logo16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 (Bitmap) 的 System.Drawing.Bitmap 型別的當地語系化資源。
        '''</summary>
        Friend ReadOnly Property merge_polygons1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("merge_polygons1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 (Bitmap) 的 System.Drawing.Bitmap 型別的當地語系化資源。
        '''</summary>
        Friend ReadOnly Property moveShapes2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("moveShapes2", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 (Bitmap) 的 System.Drawing.Bitmap 型別的當地語系化資源。
        '''</summary>
        Friend ReadOnly Property moveSharedNode1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("moveSharedNode1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 (Bitmap) 的 System.Drawing.Bitmap 型別的當地語系化資源。
        '''</summary>
        Friend ReadOnly Property nodes1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("nodes1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 (Bitmap) 的 System.Drawing.Bitmap 型別的當地語系化資源。
        '''</summary>
        Friend ReadOnly Property notenabled() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("notenabled", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 (Bitmap) 的 System.Drawing.Bitmap 型別的當地語系化資源。
        '''</summary>
        Friend ReadOnly Property offset_multi() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("offset_multi", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 (Bitmap) 的 System.Drawing.Bitmap 型別的當地語系化資源。
        '''</summary>
        Friend ReadOnly Property offset_multi1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("offset_multi1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 (Bitmap) 的 System.Drawing.Bitmap 型別的當地語系化資源。
        '''</summary>
        Friend ReadOnly Property offset_single1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("offset_single1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 (Bitmap) 的 System.Drawing.Bitmap 型別的當地語系化資源。
        '''</summary>
        Friend ReadOnly Property Ok() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Ok", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 (Cursor) 的 System.Byte[] 型別的當地語系化資源。
        '''</summary>
        Friend ReadOnly Property Pan() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("Pan", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 (Bitmap) 的 System.Drawing.Bitmap 型別的當地語系化資源。
        '''</summary>
        Friend ReadOnly Property pg_square() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("pg-square", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 (Bitmap) 的 System.Drawing.Bitmap 型別的當地語系化資源。
        '''</summary>
        Friend ReadOnly Property point_att() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("point_att", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 (Bitmap) 的 System.Drawing.Bitmap 型別的當地語系化資源。
        '''</summary>
        Friend ReadOnly Property point_distance_g1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("point_distance-g-1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 (Bitmap) 的 System.Drawing.Bitmap 型別的當地語系化資源。
        '''</summary>
        Friend ReadOnly Property polygon_att() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("polygon_att", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 (Bitmap) 的 System.Drawing.Bitmap 型別的當地語系化資源。
        '''</summary>
        Friend ReadOnly Property polygon_reshape1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("polygon_reshape1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 (Bitmap) 的 System.Drawing.Bitmap 型別的當地語系化資源。
        '''</summary>
        Friend ReadOnly Property polyline_att() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("polyline_att", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 (Bitmap) 的 System.Drawing.Bitmap 型別的當地語系化資源。
        '''</summary>
        Friend ReadOnly Property polyline_reshape1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("polyline_reshape1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 (Bitmap) 的 System.Drawing.Bitmap 型別的當地語系化資源。
        '''</summary>
        Friend ReadOnly Property quick_delete1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("quick_delete1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 (Bitmap) 的 System.Drawing.Bitmap 型別的當地語系化資源。
        '''</summary>
        Friend ReadOnly Property random_pnt_in_pg() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("random_pnt_in_pg", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 (Bitmap) 的 System.Drawing.Bitmap 型別的當地語系化資源。
        '''</summary>
        Friend ReadOnly Property random_pnt_on_pl() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("random_pnt_on_pl", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 (Bitmap) 的 System.Drawing.Bitmap 型別的當地語系化資源。
        '''</summary>
        Friend ReadOnly Property remove_redundant_nodes1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("remove_redundant_nodes1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 (Bitmap) 的 System.Drawing.Bitmap 型別的當地語系化資源。
        '''</summary>
        Friend ReadOnly Property removeDupPolylines1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("removeDupPolylines1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 (Bitmap) 的 System.Drawing.Bitmap 型別的當地語系化資源。
        '''</summary>
        Friend ReadOnly Property removePseudo() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("removePseudo", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 (Bitmap) 的 System.Drawing.Bitmap 型別的當地語系化資源。
        '''</summary>
        Friend ReadOnly Property reset1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("reset1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 (Cursor) 的 System.Byte[] 型別的當地語系化資源。
        '''</summary>
        Friend ReadOnly Property sel_new1() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("sel_new1", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 (Bitmap) 的 System.Drawing.Bitmap 型別的當地語系化資源。
        '''</summary>
        Friend ReadOnly Property select_by_circle() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("select_by_circle", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 (Bitmap) 的 System.Drawing.Bitmap 型別的當地語系化資源。
        '''</summary>
        Friend ReadOnly Property select_by_line() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("select_by_line", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 (Bitmap) 的 System.Drawing.Bitmap 型別的當地語系化資源。
        '''</summary>
        Friend ReadOnly Property select_by_polygon() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("select_by_polygon", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 (Bitmap) 的 System.Drawing.Bitmap 型別的當地語系化資源。
        '''</summary>
        Friend ReadOnly Property select_by_rect() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("select_by_rect", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 (Bitmap) 的 System.Drawing.Bitmap 型別的當地語系化資源。
        '''</summary>
        Friend ReadOnly Property select_inverse() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("select_inverse", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 (Cursor) 的 System.Byte[] 型別的當地語系化資源。
        '''</summary>
        Friend ReadOnly Property Select_Rect_ET() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("Select_Rect_ET", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 (Bitmap) 的 System.Drawing.Bitmap 型別的當地語系化資源。
        '''</summary>
        Friend ReadOnly Property split_all_vertices() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("split_all_vertices", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 (Bitmap) 的 System.Drawing.Bitmap 型別的當地語系化資源。
        '''</summary>
        Friend ReadOnly Property split_distance() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("split_distance", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 (Bitmap) 的 System.Drawing.Bitmap 型別的當地語系化資源。
        '''</summary>
        Friend ReadOnly Property split_equal_interval() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("split_equal_interval", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 (Bitmap) 的 System.Drawing.Bitmap 型別的當地語系化資源。
        '''</summary>
        Friend ReadOnly Property split_middle() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("split_middle", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 (Bitmap) 的 System.Drawing.Bitmap 型別的當地語系化資源。
        '''</summary>
        Friend ReadOnly Property split_point() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("split_point", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 (Bitmap) 的 System.Drawing.Bitmap 型別的當地語系化資源。
        '''</summary>
        Friend ReadOnly Property split_vertex() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("split_vertex", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 (Bitmap) 的 System.Drawing.Bitmap 型別的當地語系化資源。
        '''</summary>
        Friend ReadOnly Property tSpline7() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("tSpline7", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 (Bitmap) 的 System.Drawing.Bitmap 型別的當地語系化資源。
        '''</summary>
        Friend ReadOnly Property up() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("up", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 (Bitmap) 的 System.Drawing.Bitmap 型別的當地語系化資源。
        '''</summary>
        Friend ReadOnly Property up_checked() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("up_checked", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 (Bitmap) 的 System.Drawing.Bitmap 型別的當地語系化資源。
        '''</summary>
        Friend ReadOnly Property vert_g() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("vert_g", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 (Cursor) 的 System.Byte[] 型別的當地語系化資源。
        '''</summary>
        Friend ReadOnly Property VertexEdit() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("VertexEdit", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 (Bitmap) 的 System.Drawing.Bitmap 型別的當地語系化資源。
        '''</summary>
        Friend ReadOnly Property zoom_to_traverse() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("zoom_to_traverse", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 (Cursor) 的 System.Byte[] 型別的當地語系化資源。
        '''</summary>
        Friend ReadOnly Property Zoomin() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("Zoomin", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 (Cursor) 的 System.Byte[] 型別的當地語系化資源。
        '''</summary>
        Friend ReadOnly Property Zoomout() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("Zoomout", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 strBoxMakeRect 的當地語系化字串。
        '''</summary>
        Friend ReadOnly Property strBoxMakeRect() As String
            Get
                Return ResourceManager.GetString("strBoxMakeRect", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 strCMPEditSelected 的當地語系化字串。
        '''</summary>
        Friend ReadOnly Property strCMPEditSelected() As String
            Get
                Return ResourceManager.GetString("strCMPEditSelected", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 strETSquarePolygonCorners 的當地語系化字串。
        '''</summary>
        Friend ReadOnly Property strETSquarePolygonCorners() As String
            Get
                Return ResourceManager.GetString("strETSquarePolygonCorners", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 strEditValidateEdits 的當地語系化字串。
        '''</summary>
        Friend ReadOnly Property strEditValidateEdits() As String
            Get
                Return ResourceManager.GetString("strEditValidateEdits", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 strEnforcingPolyline 的當地語系化字串。
        '''</summary>
        Friend ReadOnly Property strEnforcingPolyline() As String
            Get
                Return ResourceManager.GetString("strEnforcingPolyline", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 strNullAngle 的當地語系化字串。
        '''</summary>
        Friend ReadOnly Property strNullAngle() As String
            Get
                Return ResourceManager.GetString("strNullAngle", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 strOnKeyUp 的當地語系化字串。
        '''</summary>
        Friend ReadOnly Property strOnKeyUp() As String
            Get
                Return ResourceManager.GetString("strOnKeyUp", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 strPolygonSquareCornerToolMessageNE 的當地語系化字串。
        '''</summary>
        Friend ReadOnly Property strPolygonSquareCornerToolMessageNE() As String
            Get
                Return ResourceManager.GetString("strPolygonSquareCornerToolMessageNE", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 strSquareParcelCorners 的當地語系化字串。
        '''</summary>
        Friend ReadOnly Property strSquareParcelCorners() As String
            Get
                Return ResourceManager.GetString("strSquareParcelCorners", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 strValidateEdits 的當地語系化字串。
        '''</summary>
        Friend ReadOnly Property strValidateEdits() As String
            Get
                Return ResourceManager.GetString("strValidateEdits", resourceCulture)
            End Get
        End Property
    End Module
End Namespace
