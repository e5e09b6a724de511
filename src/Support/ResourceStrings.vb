Namespace Support
    ''' <summary>
    ''' The product's string table, looked up by id. The table is not part of this source: every
    ''' member returns a stand-in that is not plain text, "#" followed by the id (for a property,
    ''' "#" followed by its name). One id gives the same value under every member name, so equal
    ''' ids stay equal and different ids differ.
    ''' </summary>
    Friend Module ResourceStrings

        ''' <summary>
        ''' Turns a numeric id or a property name into text by putting "#" in front of it. Every id
        ''' function forwards its argument unchanged to GetString, and every read-only property
        ''' passes its own name to Named. Callers can therefore switch between the id functions
        ''' without changing the text they get for an id. No member keeps state, so they can be
        ''' called in any order and as often as needed.
        ''' </summary>
        Public Function GetString(ByVal id As Integer) As String
            ' The & operator writes the Integer as its decimal digits, so id 42 gives "#42" and id
            ' 0 gives "#0". Nothing checks whether the id belongs to any table entry, so every
            ' Integer yields a value and none raises an error.
            Return "#" & id
        End Function

        ''' <summary>
        ''' Like every id function after it, this does no work of its own. Changing GetString
        ''' changes the text returned by all of them at once.
        ''' </summary>
        Public Function atr(ByVal id As Integer) As String
            Return GetString(id)
        End Function
        Public Function GetETString(ByVal id As Integer) As String
            Return GetString(id)
        End Function
        Public Function GetResourceString(ByVal id As Integer) As String
            Return GetString(id)
        End Function
        Public Function desc(ByVal id As Integer) As String
            Return GetString(id)
        End Function
        Public Function GetTransString(ByVal id As Integer) As String
            Return GetString(id)
        End Function
        Public Function ETMsg(ByVal id As Integer) As String
            Return GetString(id)
        End Function
        ''' <summary>
        ''' The digits in this function's name play no part in the result. ET_Msg102(5) returns
        ''' "#5", not anything based on 102.
        ''' </summary>
        Public Function ET_Msg102(ByVal id As Integer) As String
            Return GetString(id)
        End Function
        Public Function GetLangStr(ByVal id As Integer) As String
            Return GetString(id)
        End Function
        Public Function etxt(ByVal id As Integer) As String
            Return GetString(id)
        End Function
        Public Function LoadResString(ByVal id As Integer) As String
            Return GetString(id)
        End Function
        Public Function GetText(ByVal id As Integer) As String
            Return GetString(id)
        End Function
        Public Function ResolveResString(ByVal id As Integer) As String
            Return GetString(id)
        End Function
        Public Function TextStr(ByVal id As Integer) As String
            Return GetString(id)
        End Function
        Public Function MsgIn(ByVal id As Integer) As String
            Return GetString(id)
        End Function
        Public Function ReadString(ByVal id As Integer) As String
            Return GetString(id)
        End Function
        Public Function g_StringTable(ByVal id As Integer) As String
            Return GetString(id)
        End Function
        Public Function ReadResString(ByVal id As Integer) As String
            Return GetString(id)
        End Function
        Public Function Messages(ByVal id As Integer) As String
            Return GetString(id)
        End Function

        ''' <summary>
        ''' Produces the text of a property from its name, "Message" giving "#Message". Each shown
        ''' name begins with a letter, so a property's value never equals an id's value, which is
        ''' "#" followed by digits or a minus sign.
        ''' </summary>
        Private Function Named(ByVal name As String) As String
            Return "#" & name
        End Function

        ''' <summary>
        ''' Each property is computed again on every read and passes Named its own name as a
        ''' literal, so renaming a property leaves its value unchanged until the literal is edited
        ''' too.
        ''' </summary>
        Public ReadOnly Property FolderGUID As String
            Get
                Return Named("FolderGUID")
            End Get
        End Property
        Public ReadOnly Property Message As String
            Get
                Return Named("Message")
            End Get
        End Property
        Public ReadOnly Property Circle_Tool As String
            Get
                Return Named("Circle_Tool")
            End Get
        End Property
        Public ReadOnly Property ComandBarES As String
            Get
                Return Named("ComandBarES")
            End Get
        End Property
        Public ReadOnly Property CommandBarName As String
            Get
                Return Named("CommandBarName")
            End Get
        End Property
        Public ReadOnly Property CommandCategory As String
            Get
                Return Named("CommandCategory")
            End Get
        End Property
        Public ReadOnly Property Commands As String
            Get
                Return Named("Commands")
            End Get
        End Property
        ''' <summary>
        ''' Differs from Commands only by the trailing digit, so the two values differ: "#Commands1"
        ''' against "#Commands".
        ''' </summary>
        Public ReadOnly Property Commands1 As String
            Get
                Return Named("Commands1")
            End Get
        End Property
        Public ReadOnly Property ErrMsg As String
            Get
                Return Named("ErrMsg")
            End Get
        End Property
        Public ReadOnly Property Pie_Tool As String
            Get
                Return Named("Pie_Tool")
            End Get
        End Property
        Public ReadOnly Property Polygon_Tool As String
            Get
                Return Named("Polygon_Tool")
            End Get
        End Property
        Public ReadOnly Property Polyline_Tool As String
            Get
                Return Named("Polyline_Tool")
            End Get
        End Property
        ''' <summary>
        ''' The Caption and Name properties of one shape give different texts, "#s_donutCaption"
        ''' against "#s_donutName", so a caller can tell them apart.
        ''' </summary>
        Public ReadOnly Property s_donutCaption As String
            Get
                Return Named("s_donutCaption")
            End Get
        End Property
        Public ReadOnly Property s_donutName As String
            Get
                Return Named("s_donutName")
            End Get
        End Property
        Public ReadOnly Property s_pieCaption As String
            Get
                Return Named("s_pieCaption")
            End Get
        End Property
        Public ReadOnly Property s_pieName As String
            Get
                Return Named("s_pieName")
            End Get
        End Property
        Public ReadOnly Property s_polygonCaption As String
            Get
                Return Named("s_polygonCaption")
            End Get
        End Property
        Public ReadOnly Property s_polygonName As String
            Get
                Return Named("s_polygonName")
            End Get
        End Property
        Public ReadOnly Property s_polylineCaption As String
            Get
                Return Named("s_polylineCaption")
            End Get
        End Property
        ''' <summary>
        ''' The last property follows the same rule as the rest and returns "#s_polylineName".
        ''' </summary>
        Public ReadOnly Property s_polylineName As String
            Get
                Return Named("s_polylineName")
            End Get
        End Property
    End Module
End Namespace
