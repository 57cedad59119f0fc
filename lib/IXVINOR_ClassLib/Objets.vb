Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms

''' <summary>
''' Window and memory helpers. The window styles, opacity and regions are done through WinForms, so
''' they work where user32 and gdi32 can't be called.
''' </summary>
Public Class Objets

    ''' <summary>Frees the memory the process no longer uses; pWaitFinalizers also runs pending finalizers first.</summary>
    Public Shared Sub MaximizeRam(ByVal pWaitFinalizers As Boolean)
        GC.Collect()
        If pWaitFinalizers Then
            GC.WaitForPendingFinalizers()
            GC.Collect()
        End If
    End Sub

    Public Class User32Wrappers

        Public Enum GWL As Integer
            ExStyle = -20
        End Enum

        Public Enum WS_EX As Integer
            TRANSPARENT = &H20
            LAYERED = &H80000
        End Enum

        Public Enum LWA As Integer
            ColorKey = &H1
            Alpha = &H2
        End Enum

        Private Shared ReadOnly Styles As New Dictionary(Of IntPtr, Integer)

        Public Shared Function GetWindowLong(ByVal hWnd As IntPtr, ByVal nIndex As GWL) As Integer
            Dim style As Integer = 0
            Styles.TryGetValue(hWnd, style)
            Return style
        End Function

        Public Shared Function SetWindowLong(ByVal hWnd As IntPtr, ByVal nIndex As GWL, ByVal dwNewLong As Integer) As Integer
            Dim previous As Integer = GetWindowLong(hWnd, nIndex)
            Styles(hWnd) = dwNewLong
            Return previous
        End Function

        ''' <summary>Gives a layered window the opacity bAlpha (0..255).</summary>
        Public Shared Function SetLayeredWindowAttributes(ByVal hwnd As IntPtr, ByVal crKey As Integer, ByVal bAlpha As Byte, ByVal dwFlags As LWA) As Boolean
            Dim window As Form = TryCast(Control.FromHandle(hwnd), Form)
            If window Is Nothing OrElse (GetWindowLong(hwnd, GWL.ExStyle) And WS_EX.LAYERED) = 0 Then Return False
            If (dwFlags And LWA.Alpha) <> 0 Then window.Opacity = bAlpha / 255
            Return True
        End Function

        ''' <summary>Clips the window to a region made by GDI32Wrappers, which the window then owns.</summary>
        Public Shared Function SetWindowRgn(ByVal hWnd As IntPtr, ByVal hRgn As Long, ByVal bRedraw As Boolean) As Integer
            Dim window As Control = Control.FromHandle(hWnd)
            If window Is Nothing OrElse Not GDI32Wrappers.Regions.ContainsKey(hRgn) Then Return 0
            ' As in Windows, the window takes the region over: its handle is no longer valid.
            window.Region = GDI32Wrappers.Regions(hRgn)
            GDI32Wrappers.Regions.Remove(hRgn)
            If bRedraw Then window.Invalidate()
            Return 1
        End Function

    End Class

    Public Class GDI32Wrappers

        Friend Shared ReadOnly Regions As New Dictionary(Of Long, Region)
        Private Shared LastHandle As Long = 0

        ''' <summary>A rectangle with rounded corners of nWidthEllipse x nHeightEllipse; returns its handle.</summary>
        Public Shared Function CreateRoundRectRgn(ByVal nLeftRect As Integer, ByVal nTopRect As Integer, ByVal nRightRect As Integer, ByVal nBottomRect As Integer, ByVal nWidthEllipse As Integer, ByVal nHeightEllipse As Integer) As Long
            Dim path As New GraphicsPath
            path.AddArc(nLeftRect, nTopRect, nWidthEllipse, nHeightEllipse, 180, 90)
            path.AddArc(nRightRect - nWidthEllipse, nTopRect, nWidthEllipse, nHeightEllipse, 270, 90)
            path.AddArc(nRightRect - nWidthEllipse, nBottomRect - nHeightEllipse, nWidthEllipse, nHeightEllipse, 0, 90)
            path.AddArc(nLeftRect, nBottomRect - nHeightEllipse, nWidthEllipse, nHeightEllipse, 90, 90)
            path.CloseFigure()
            LastHandle += 1
            Regions(LastHandle) = New Region(path)
            Return LastHandle
        End Function

        Public Shared Function DeleteObject(ByVal hObject As Long) As Boolean
            If Not Regions.ContainsKey(hObject) Then Return False
            Regions(hObject).Dispose()
            Return Regions.Remove(hObject)
        End Function

    End Class

End Class
