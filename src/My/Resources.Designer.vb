Imports System.Dynamic

Namespace My
    ''' <summary>
    ''' The project's string resources (My/Resources.resx), read by name at run time. A name the
    ''' table does not hold reads as its own key.
    ''' </summary>
    <HideModuleName()>
    Friend Module ResourcesAccess
        Private ReadOnly Table As New ResourceTable()

        Friend ReadOnly Property Resources As Object
            Get
                Return Table
            End Get
        End Property

        Private Class ResourceTable
            Inherits DynamicObject
            Private ReadOnly Manager As New Global.System.Resources.ResourceManager("My.Resources", GetType(ResourceTable).Assembly) With {.IgnoreCase = True}

            Public Overrides Function TryGetMember(ByVal binder As GetMemberBinder, ByRef result As Object) As Boolean
                result = If(Manager.GetString(binder.Name), binder.Name)
                Return True
            End Function
        End Class
    End Module
End Namespace
