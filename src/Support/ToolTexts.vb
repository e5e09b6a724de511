Namespace Support

    ''' <summary>
    ''' Texts of the buffer-graphics and build-polygons tools. Each holds its own name, except the
    ''' registration key format (the class GUID fills its placeholder) and the shape field's name.
    ''' </summary>
    Friend Module cConst
        ''' <summary>
        ''' When passed to String.Format with a GUID of "ABC", this gives
        ''' HKEY_CLASSES_ROOT\CLSID\{ABC}. The "{{" and "}}" come out as single braces and "{0}"
        ''' between them takes the GUID, so a GUID that already carries braces would come out with
        ''' its braces doubled.
        ''' </summary>
        Public Const cComponentCAD As String = "HKEY_CLASSES_ROOT\CLSID\{{{0}}}"
        ''' <summary>
        ''' Its text is a field name rather than its own identifier, so editing it changes the field
        ''' name every caller uses, not a key.
        ''' </summary>
        Public Const ch_ShapeField As String = "Shape"
        ''' <summary>
        ''' From here on each text equals its identifier, so the string itself is what reaches a
        ''' lookup or a message. Renaming a constant leaves its text unchanged, while editing the
        ''' string changes it for every caller.
        ''' </summary>
        Public Const csET As String = "csET"
        Public Const csBufferGraphics As String = "csBufferGraphics"
        Public Const csPromptSelBufferGraphics As String = "csPromptSelBufferGraphics"
        Public Const csBufferGraphicsName As String = "csBufferGraphicsName"
        Public Const csPromptSelExtent As String = "csPromptSelExtent"
        Public Const csNothing As String = "csNothing"
        Public Const csErr As String = "csErr"
        Public Const csErrDes As String = "csErrDes"
        Public Const csErrSours As String = "csErrSours"
        Public Const csFailSetCurFinish As String = "csFailSetCurFinish"
        Public Const csBufferValue As String = "csBufferValue"
        Public Const csMultiDes As String = "csMultiDes"
        Public Const csFailGetMinAcceptValue As String = "csFailGetMinAcceptValue"
        Public Const keyboard_buffergraphics As String = "keyboard_buffergraphics"
        Public Const chMsgTitleSpc As String = "chMsgTitleSpc"
        Public Const ET_csFeatureClass As String = "ET_csFeatureClass"
        Public Const csET_Area As String = "csET_Area"
        Public Const csFailBufferGraphics As String = "csFailBufferGraphics"
        Public Const csFailMouseMove As String = "csFailMouseMove"
        Public Const csBuildPolygs As String = "csBuildPolygs"
        Public Const csPromptSelChangedFeatures As String = "csPromptSelChangedFeatures"
        Public Const csBuildPolygsName As String = "csBuildPolygsName"
        Public Const csOutLinkerActivatedIsSet As String = "csOutLinkerActivatedIsSet"
        Public Const csFailOutLinkerData As String = "csFailOutLinkerData"
        Public Const csFailOutLinkerDataStart As String = "csFailOutLinkerDataStart"
        Public Const csCurrLayer As String = "csCurrLayer"
        Public Const csDatabase As String = "csDatabase"
        Public Const csSelFeatureLayer As String = "csSelFeatureLayer"
        Public Const csTarget As String = "csTarget"
        Public Const csFailNoCurrLayerForPolys As String = "csFailNoCurrLayerForPolys"
        Public Const csFailSelTargetLayer As String = "csFailSelTargetLayer"
        Public Const csFailBuildPolygs As String = "csFailBuildPolygs"
    End Module

    ''' <summary>
    ''' Texts of the split-at-distance tool. Each holds its own name, except the registration key
    ''' format, whose placeholder the class GUID fills.
    ''' </summary>
    Friend Module clsStringsR
        ''' <summary>
        ''' This is the same format as cComponentCAD but a separate constant, so a change to one
        ''' does not reach the other.
        ''' </summary>
        Public Const ET_CLSIDKeyFormat As String = "HKEY_CLASSES_ROOT\CLSID\{{{0}}}"
        Public Const EE_Category As String = "EE_Category"
        Public Const ET_SplitDistance As String = "ET_SplitDistance"
        Public Const ET_SplitDistance_Dexc As String = "ET_SplitDistance_Dexc"
        Public Const ET_SplitDistance_ToolTip As String = "ET_SplitDistance_ToolTip"
        Public Const ET_SplitDistance_Name As String = "ET_SplitDistance_Name"
        Public Const ET_SplitDistance_Layer As String = "ET_SplitDistance_Layer"
        Public Const ET_SplitDistance_dist As String = "ET_SplitDistance_dist"
        Public Const ET_SplitDistance_halfdist As String = "ET_SplitDistance_halfdist"
        Public Const ET_SplitDistance_Title As String = "ET_SplitDistance_Title"
        Public Const ET_SplitDistance_Operation As String = "ET_SplitDistance_Operation"
        Public Const ET_KeyStateRefresh As String = "ET_KeyStateRefresh"
        Public Const ET_KeyStateNone As String = "ET_KeyStateNone"
        Public Const ET_WindowFeatures As String = "ET_WindowFeatures"
        ''' <summary>
        ''' Each numbered error is a separate constant whose text is its own name, digits included.
        ''' </summary>
        Public Const EE_Error_01 As String = "EE_Error_01"
        Public Const EE_Error_02 As String = "EE_Error_02"
        Public Const EE_Error_03 As String = "EE_Error_03"
        Public Const EE_Error_SplitDistance001 As String = "EE_Error_SplitDistance001"
        Public Const EE_Error_SplitDistance002 As String = "EE_Error_SplitDistance002"
        Public Const EE_Error_SplitDistance003 As String = "EE_Error_SplitDistance003"
        Public Const EE_Error_SplitDistance004 As String = "EE_Error_SplitDistance004"
        Public Const EE_Error_SplitDistance005 As String = "EE_Error_SplitDistance005"
        Public Const EE_Error_SplitDistance006 As String = "EE_Error_SplitDistance006"
        Public Const EE_Error_SplitDistance007 As String = "EE_Error_SplitDistance007"
    End Module

    ''' <summary>
    ''' Texts of the delete-vertices tool, looked up by key. A key reads as itself.
    ''' </summary>
    Friend Module RenveTiaLanguage102
        ''' <summary>
        ''' No lookup takes place: a key of "X" returns "X" and Nothing returns Nothing. Callers
        ''' therefore receive the key they passed, never another text.
        ''' </summary>
        Public Function GetLanguageInfo(ByVal sKey As String) As String
            Return sKey
        End Function
    End Module

    ''' <summary>
    ''' The id the T-spline command hands to the authorization check.
    ''' </summary>
    Friend Module myAuthorization
        ''' <summary>
        ''' The authorization check receives exactly the text "ETManualEdit", the same as the
        ''' constant's name.
        ''' </summary>
        Public Const ETManualEdit As String = "ETManualEdit"
    End Module

    ''' <summary>
    ''' The HTML Help command numbers, as the HTML Help API defines them.
    ''' </summary>
    Friend Enum HTMLHelpConstants
        ''' <summary>
        ''' Only the context command is defined. Any other HTML Help command needs its own member,
        ''' set to the value the API assigns it.
        ''' </summary>
        HH_HELP_CONTEXT = 15
    End Enum

    ''' <summary>
    ''' The module's one key, SetSelectionLayer, is kept apart from ToolTexts and is reached through
    ''' this module.
    ''' </summary>
    Friend Module ResETSelectByPolylineMessages
        Public Const SetSelectionLayer As String = "SetSelectionLayer"
    End Module

    ''' <summary>
    ''' Texts the tools use by bare name. Each holds its own name, except the registration key
    ''' format ETComCat (the class GUID fills its placeholder) and ResFTMerge, the Selection_Layer
    ''' value that means the editor's current layer (the setting's default).
    ''' </summary>
    Friend Module ToolTexts
        ' ETRemoveDupPolylines
        Public Const TXT_CATEGORY As String = "TXT_CATEGORY"
        ''' <summary>
        ''' The misspelt name is also the key text, so anything matched against it must be spelt
        ''' TXT_TOOL_TITTLE exactly.
        ''' </summary>
        Public Const TXT_TOOL_TITTLE As String = "TXT_TOOL_TITTLE"
        Public Const TXT_TOOL_DES As String = "TXT_TOOL_DES"
        Public Const TXT_REMOVE_DUP_POLYLINE As String = "TXT_REMOVE_DUP_POLYLINE"
        Public Const TXT_REMOVE_DUP_POLYLINE_MSG As String = "TXT_REMOVE_DUP_POLYLINE_MSG"
        ''' <summary>
        ''' The text keeps the name's spelling and its lower case, and the two keys differ only by
        ''' the "_init" suffix.
        ''' </summary>
        Public Const TXT_remove_dup_polylies_init As String = "TXT_remove_dup_polylies_init"
        Public Const TXT_remove_dup_polylies As String = "TXT_remove_dup_polylies"
        Public Const TXT_glfastdraw As String = "TXT_glfastdraw"
        Public Const TXT_mouse_move As String = "TXT_mouse_move"
        Public Const AN_ERRER As String = "AN_ERRER"
        Public Const AN_DES As String = "AN_DES"
        Public Const AN_IN As String = "AN_IN"
        Public Const CONTACT As String = "CONTACT"
        Public Const GF_DB_ID As String = "GF_DB_ID"
        Public Const F_ID_Sort As String = "F_ID_Sort"

        ' ETSelectByPolyline, ETSelGraphicsCommand
        Public Const ResRenveTiaTitle As String = "ResRenveTiaTitle"
        Public Const ResMenuSelectByPolyline As String = "ResMenuSelectByPolyline"
        Public Const ResToolTipSelectByPolyline As String = "ResToolTipSelectByPolyline"
        Public Const ResNameSelectByPolyline As String = "ResNameSelectByPolyline"
        Public Const ResMenuSetSelectGraphicsLayerCommand As String = "ResMenuSetSelectGraphicsLayerCommand"
        Public Const ResNameSetSelectGraphicsLayerCommand As String = "ResNameSetSelectGraphicsLayerCommand"
        ''' <summary>
        ''' This is the one text in the module that is not its own name. Changing the literal
        ''' changes which Selection_Layer value stands for the editor's current layer.
        ''' </summary>
        Public Const ResFTMerge As String = "Current Edited Layer"
        Public Const ResMustBeInEditMode1 As String = "ResMustBeInEditMode1"
        Public Const ResSelectionLayerNotVisible As String = "ResSelectionLayerNotVisible"
        Public Const ResProcessTermination As String = "ResProcessTermination"
        Public Const ResErrorNumberIs As String = "ResErrorNumberIs"
        Public Const ResError As String = "ResError"
        Public Const ResErrorSourceIS As String = "ResErrorSourceIS"
        Public Const ResTagGraphics As String = "ResTagGraphics"
        Public Const ResTabPageyellowInt As String = "ResTabPageyellowInt"

        ' ETBoundingCircleGraphics
        Public Const ET_Category As String = "ET_Category"
        Public Const ETBoundingCircleG_Caption As String = "ETBoundingCircleG_Caption"
        Public Const ETBoundingCircleG_MSG As String = "ETBoundingCircleG_MSG"
        Public Const ETBoundingCircleG_Name As String = "ETBoundingCircleG_Name"
        Public Const ET_ErrorNumberFollows As String = "ET_ErrorNumberFollows"
        Public Const ET_ErrorDescriptionFollows As String = "ET_ErrorDescriptionFollows"
        Public Const ET_ErrorSourceFollows As String = "ET_ErrorSourceFollows"
        Public Const ET_ErrorIn As String = "ET_ErrorIn"
        Public Const ET_ErrMsgTitle As String = "ET_ErrMsgTitle"
        Public Const ETbbox_select_HelpTopic As String = "ETbbox_select_HelpTopic"
        Public Const ETGeneral_ETSelectedFeatures As String = "ETGeneral_ETSelectedFeatures"
        Public Const ETGeneral_Fixed_bbox_btn_Clicked As String = "ETGeneral_Fixed_bbox_btn_Clicked"
        Public Const ETGeneral_ETNone As String = "ETGeneral_ETNone"
        Public Const ET_INTERSECT As String = "ET_INTERSECT"

        ' ETDrawCircleDonut
        Public Const ETModName As String = "ETModName"
        ''' <summary>
        ''' This is a third, independent copy of the key format in cComponentCAD and
        ''' ET_CLSIDKeyFormat, with the same "{{{0}}}" escaping.
        ''' </summary>
        Public Const ETComCat As String = "HKEY_CLASSES_ROOT\CLSID\{{{0}}}"
        ''' <summary>
        ''' A leading underscore is legal because letters follow it, and the text repeats the name
        ''' with the underscore included.
        ''' </summary>
        Public Const _cl_StreamType_Arc As String = "_cl_StreamType_Arc"
        Public Const _cl_StreamType_Vertices As String = "_cl_StreamType_Vertices"
        Public Const _cl_PolylineType_True_Arcs As String = "_cl_PolylineType_True_Arcs"
        Public Const _cl_PolylineType_Vertices As String = "_cl_PolylineType_Vertices"
        Public Const _cl_NONE As String = "_cl_NONE"
        Public Const _gc_ArcNum As String = "_gc_ArcNum"
        Public Const _resCH_StringCreatePolygon As String = "_resCH_StringCreatePolygon"
        Public Const _bcUndoExtentMapExtent As String = "_bcUndoExtentMapExtent"
        Public Const GEN_UNDOBCSTRING As String = "GEN_UNDOBCSTRING"

        ' ETConvexGraphics
        Public Const Constant_PolygonIndex As String = "Constant_PolygonIndex"
        Public Const Constant_FullPart As String = "Constant_FullPart"

        ' ETSquarePgCorners
        Public Const gETEditorBar As String = "gETEditorBar"
    End Module

End Namespace
