Imports System.Reflection
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geometry
Imports Support

''' <summary>
''' The toolbars and menus as the host builds them, the launchers that put a tool on a bar, the
''' controls the bars embed, and the registration the installer runs.
''' </summary>
Public Class BarsTests

    ''' <summary>Stands for the tool stack the split launchers anchor on, which no class of the
    ''' program is: its id reads as its resource name.</summary>
    <ProgId("nortenix_MainToolStack_Guid")>
    Public Class ToolStack
    End Class

    ''' <summary>
    ''' Gives a fresh host whose bars the tests search by id. It clears the recorded dialog messages
    ''' first so that counts start at zero. It also loads the program's assembly before opening the
    ''' bars.
    ''' </summary>
    Private Shared Function Opened() As ArcMapHost.HostSession
        Dialogs.Reset()
        Dim s As New ArcMapHost.HostSession()
        s.LoadAssembly(GetType(EvdaTo.ETGRMenu).Assembly)
        s.OpenBars()
        Return s
    End Function

    ''' <summary>
    ''' The result is cast to the stub's CommandBar so that the tests can read its Items list
    ''' directly.
    ''' </summary>
    Private Shared Function Bar(ByVal s As ArcMapHost.HostSession, ByVal id As String) As CommandBar
        Return DirectCast(s.Document.CommandBars.Find(id, True), CommandBar)
    End Function

    ''' <summary>
    ''' The item type names come back in bar order, so an assertion also checks the order of the
    ''' items.
    ''' </summary>
    Private Shared Function Names(ByVal b As CommandBar) As String()
        Return b.Items.Select(Function(i) i.Type.Name).ToArray()
    End Function

    <Fact>
    Public Sub BarsShowTheItemsThatResolveToClassesOfTheProgram()
        Dim s = Opened()
        Dim menu = Bar(s, EvdaTo.ETGRMenu.ClassId)
        Assert.Equal({"ETGRNameCombo", "ETGRToolbar", "NORTENIXMainToolbar"}, Names(menu))
        ' The two sub-bars resolve as classes but hold no items of their own.
        Assert.Empty(DirectCast(menu.Items(1), CommandBar).Items)
        Assert.Empty(DirectCast(menu.Items(2), CommandBar).Items)
        Assert.Equal({"ETSplitPoint", "ETSplitMiddle", "ETSplitVertex"}, Names(Bar(s, EvdaTo.SplitMenu.ClassId)))
        ' Items named by hidden ids, by names no class has, or by Chr() codes resolve to nothing.
        For Each t In {GetType(EvdaTo.ETMiscToolbar), GetType(EvdaTo.ETAttributesToolbar), GetType(EvdaTo.GDSMenu), GetType(EvdaTo.OffMenu),
                       GetType(EvdaTo.WelroFen), GetType(EvdaTo.SelMenu), GetType(EvdaTo.SketchMenu)}
            ' Each of these bars exists after OpenBars, but none of its items resolves to a class.
            Assert.Empty(Bar(s, t.FullName).Items)
        Next
    End Sub

    <Fact>
    Public Sub SplitLaunchersPutTheirOwnSplitterBeforeTheToolStackAndMakeItCurrent()
        Dim s = Opened()
        Dim main = Bar(s, "ETMainToolbar")
        ' Without the tool stack the launcher stops at reading its place, with its message.
        s.CreateCommand(Of EvdaTo.splitPoint)().OnClick()
        Assert.Single(Dialogs.Messages)
        Assert.Empty(main.Items)
        ' Registering ToolStack lets its ProgId resolve as a bar item. The Finally block removes
        ' it again so that later tests see the shared registry as it was.
        CommandRegistry.Types.Add(GetType(ToolStack))
        Try
            main.Add("nortenix_MainToolStack_Guid")
            ' Each pair holds a launcher type and the item type name it should place. After each
            ' click, the bar holds only that launcher's splitter ahead of the stack. For example,
            ' splitPoint gives {ETSplitPoint, ToolStack}, and splitMiddle then gives
            ' {ETSplitMiddle, ToolStack}, not three items.
            For Each pair In {({GetType(EvdaTo.splitPoint), "ETSplitPoint"}), ({GetType(EvdaTo.splitMiddle), "ETSplitMiddle"}), ({GetType(EvdaTo.splitVertex), "ETSplitVertex"})}
                Dim launcher = DirectCast(Activator.CreateInstance(DirectCast(pair(0), Type)), ESRI.ArcGIS.ADF.BaseClasses.BaseCommand)
                launcher.OnCreate(s.Application)
                launcher.OnClick()
                Assert.Equal({CStr(pair(1)), "ToolStack"}, Names(main))
                ' The placed splitter must start a group and become the current tool.
                Assert.True(main.Items(0).Group)
                Assert.Same(main.Items(0), s.Application.CurrentTool)
            Next
            ' Dialogs is not reset between the two phases, so the single message is still the one
            ' from the failed first click. The successful launches added none.
            Assert.Single(Dialogs.Messages)
        Finally
            CommandRegistry.Types.Remove(GetType(ToolStack))
        End Try
    End Sub

    <Fact>
    Public Sub LaunchersWhoseBarIsNamedByAHiddenIdOrANameNoBarHasLeaveTheBarsAsTheyAre()
        Dim s = Opened()
        ' The items on all bars are counted before the clicks so that the total can be compared
        ' afterwards.
        Dim before = DirectCast(s.Document.CommandBars, CommandBars).Bars.Sum(Function(b) b.Items.Count)
        For Each t In {GetType(EvdaTo.s_circle), GetType(EvdaTo.s_donut), GetType(EvdaTo.s_pie), GetType(EvdaTo.s_polygon), GetType(EvdaTo.s_polyline),
                       GetType(EvdaTo.s_spline), GetType(EvdaTo.selBox), GetType(EvdaTo.selCircle), GetType(EvdaTo.selPolygon), GetType(EvdaTo.selPolyline),
                       GetType(EvdaTo.smootBezier), GetType(EvdaTo.smoothB), GetType(EvdaTo.smoothT), GetType(EvdaTo.splitAllVertices),
                       GetType(EvdaTo.splitDistance), GetType(EvdaTo.offDouble), GetType(EvdaTo.offMulti), GetType(EvdaTo.offSingle),
                       GetType(EvdaTo.densify), GetType(EvdaTo.densifyAngle), GetType(EvdaTo.generalize)}
            Dim launcher = DirectCast(Activator.CreateInstance(t), ESRI.ArcGIS.ADF.BaseClasses.BaseCommand)
            launcher.OnCreate(s.Application)
            ' These launchers report themselves enabled, yet clicking them must change nothing.
            Assert.True(launcher.Enabled)
            launcher.OnClick()
        Next
        ' No message, no current tool and an unchanged item total together show that each click
        ' left everything alone.
        Assert.Empty(Dialogs.Messages)
        Assert.Null(s.Application.CurrentTool)
        Assert.Equal(before, DirectCast(s.Document.CommandBars, CommandBars).Bars.Sum(Function(b) b.Items.Count))
    End Sub

    <Fact>
    Public Sub LayerComboOnItsBarListsTheMapsLayers()
        ' No bars are opened here, because only the combo control and the session's layers are
        ' under test.
        Dialogs.Reset()
        Dim s As New ArcMapHost.HostSession()
        s.AddLayer("Parcels", esriGeometryType.esriGeometryPolygon, {"POLYGON((0 0,10 0,10 10,0 10,0 0))"})
        s.AddLayer("Roads", esriGeometryType.esriGeometryPolyline, {"LINESTRING(0 0,10 10)"})
        Dim control = s.CreateCommand(Of EvdaTo.ETGRLayerCombo)()
        Dim box = MapSession.Session.LayerCombo
        ' The control's window is the shared combo held in MapSession, which is why later layers
        ' show in it.
        Assert.Equal(box.Handle.ToInt32(), control.hWnd)
        Assert.Equal({"Parcels", "Roads"}, box.Items.Cast(Of String)().ToArray())
        ' A layer added later shows without making the control again.
        s.AddLayer("Wells", esriGeometryType.esriGeometryPoint, {"POINT(5 5)"})
        Assert.Equal({"Parcels", "Roads", "Wells"}, box.Items.Cast(Of String)().ToArray())
    End Sub

    <Fact>
    Public Sub SettingsPanelOnItsBarOpensTheSettingsAtTheSavedTab()
        Dialogs.Reset()
        Dim s As New ArcMapHost.HostSession()
        Dim command = s.CreateCommand(Of EvdaTo.ETOpenSettingsDialog)()
        ' The command's window handle is mapped back to the control, which must be the run panel
        ' of the shared command form.
        Dim panel = Control.FromHandle(New IntPtr(command.hWnd))
        Assert.Same(MapSession.CommandForm.RunPanel, panel)
        Dim settings = SettingsAccessor.Settings
        Dim oldTab = settings.CurTab
        Try
            ' Each pair holds a saved tab index and the resource id of the caption its Cancel
            ' button should show.
            For Each tabAndCaption In {({4, 79385}), ({2, 78936})}
                settings.CurTab = tabAndCaption(0)
                Dim openedAt = -1, cancelCaption = ""
                ' The handler runs when the settings form opens. It records the selected tab and
                ' the Cancel caption, then clicks Cancel so that the modal form closes.
                Dialogs.Answer(Of SettingsForm)(
                    Sub(f)
                        openedAt = f.tabCon.SelectedIndex
                        cancelCaption = f.cmdNORTENIXCancel.Text
                        f.cmdNORTENIXCancel.PerformClick()
                    End Sub)
                ' Control.OnClick is protected, so reflection calls it to raise the panel's Click
                ' as a user click would.
                GetType(Control).GetMethod("OnClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(panel, {EventArgs.Empty})
                Assert.Equal(tabAndCaption(0), openedAt)
                Assert.Equal(ResourceStrings.GetString(tabAndCaption(1)), cancelCaption)
            Next
            ' A click on the command itself only says where the settings are.
            command.OnClick()
            Assert.Equal({ResourceStrings.GetString(14566)}, Dialogs.Messages)
        Finally
            ' The saved tab belongs to the shared settings, so it is put back even when an
            ' assertion fails.
            settings.CurTab = oldTab
        End Try
    End Sub

    <Fact>
    Public Sub InstallRegistersEachBarAndCommandInItsCategoryAndUninstallTakesThemOut()
        ' Mono's RegistrationServices registers nothing, so this runs what RegisterAssembly and
        ' UnregisterAssembly run for each class of the assembly: its (un)registration function.
        Dim asm = GetType(EvdaTo.Installer1).Assembly
        ' DeclaredOnly limits the search to functions declared on the type itself, so a base
        ' class's registration function is not run again for every subclass.
        Dim functions = Function(attribute As Type, t As Type) t.GetMethods(BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.DeclaredOnly).Where(Function(x) x.IsDefined(attribute, False))
        Dim run = Sub(attribute As Type, t As Type)
                      For Each m In functions(attribute, t)
                          m.Invoke(Nothing, {t})
                      Next
                  End Sub
        Dim bars = asm.GetTypes().Where(Function(t) GetType(ESRI.ArcGIS.ADF.BaseClasses.BaseToolbar).IsAssignableFrom(t) OrElse GetType(ESRI.ArcGIS.ADF.BaseClasses.BaseMenu).IsAssignableFrom(t)).ToList()
        Dim commands = asm.GetTypes().Where(Function(t) GetType(ESRI.ArcGIS.ADF.BaseClasses.BaseCommand).IsAssignableFrom(t)).ToList()
        ' Only types that declare a registration function are checked.
        For Each t In bars.Concat(commands).Where(Function(x) functions(GetType(ComRegisterFunctionAttribute), x).Any())
            ' Both registries are cleared before each type so that the counts reflect that type
            ' alone.
            MxCommands.Registered.Clear()
            MxCommandBars.Registered.Clear()
            run(GetType(ComRegisterFunctionAttribute), t)
            ' A bar or menu belongs in the command bar category, and a command in the command
            ' category.
            Dim own = If(bars.Contains(t), MxCommandBars.Registered, MxCommands.Registered)
            Dim other = If(bars.Contains(t), MxCommands.Registered, MxCommandBars.Registered)
            ' Exactly one entry must land in its own category and none in the other. The type name
            ' labels a failure.
            Assert.True(own.Count = 1 AndAlso other.Count = 0, t.Name)
            run(GetType(ComUnregisterFunctionAttribute), t)
            ' Unregistering must empty the category that registration filled.
            Assert.True(own.Count = 0, t.Name)
        Next
    End Sub
End Class
