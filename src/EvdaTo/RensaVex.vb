' Converts a map point to a screen position for a box of given size, moving it so the box stays on
' the primary screen.
Imports System.Math
Imports ESRI.ArcGIS.Geometry

Namespace EvdaTo
Public Class RensaVex
    Private m_application As ESRI.ArcGIS.ArcMapUI.IMxApplication
    Private m_hWnd As Integer

    Friend Function TryComputeScreenPosition(ByVal pPoint As ESRI.ArcGIS.Geometry.IPoint, _
    ByRef Xlast As Integer, ByRef Ylast As Integer, ByVal TheWidht As Integer, _
    ByVal TheHeight As Integer) As Boolean
        Try
            'sposto nel punto giusto
            Dim ax As Integer = 0
            Dim ay As Integer = 0
            Dim maxX As Integer
            Dim maxY As Integer
            Dim resulte As Integer
            Dim rc As Support.MapSession.RECT
            Dim pSC As ESRI.ArcGIS.Display.IScreenDisplay
            Dim pDT As ESRI.ArcGIS.Display.IDisplayTransformation
            pSC = Support.MapSession.MxApplication.Display
            pDT = pSC.DisplayTransformation
            m_hWnd = pSC.hWnd
            resulte = Support.MapSession.GetWindowRect(m_hWnd, rc)
            ' FromMapPoint gives window pixels (x into ay, y into ax); adding the window's left
            ' and top makes them screen coordinates.
            pDT.FromMapPoint(pPoint, ay, ax)
            ay = ay + rc.Left : ax = ax + rc.Top
            maxX = System.Windows.Forms.Screen.PrimaryScreen.Bounds.Width - TheWidht
            maxY = System.Windows.Forms.Screen.PrimaryScreen.Bounds.Height - TheHeight
            ' Past the right or bottom edge the box opens on the other side: screen 1920, width
            ' 300 gives maxX 1620, so x 1700 yields 1400. On error the outputs stay unchanged and
            ' False returns.
            Xlast = CInt(IIf(maxX < ay, ay - TheWidht, ay))
            Ylast = CInt(IIf(maxY < ax, ax - TheHeight, ax))
            TryComputeScreenPosition = True
        Catch
            Dim answer As MsgBoxResult = MsgBox(Err.Description)
            TryComputeScreenPosition = False
        End Try
    End Function

End Class
End Namespace
