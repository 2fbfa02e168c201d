''' <summary>
''' A window rectangle for GetWindowRect and GetClientRect. It sits outside Utils so that in
''' GEViewer, which imports both, it wins over WPF's System.Windows.Rect.
''' </summary>
Public Structure RECT
    ''' <summary>
    ''' The four fields keep the Win32 RECT order (left, top, right, bottom), because the structure
    ''' is passed ByRef to GetWindowRect and GetClientRect and filled field by field in that order.
    ''' </summary>
    Public Left As Integer
    Public Top As Integer
    Public Right As Integer
    Public Bottom As Integer
    ''' <summary>
    ''' Width is derived, not stored: Left 10 and Right 110 give 100. For a rectangle from
    ''' GetClientRect, Left and Top are zero, so Width and Height are the client size.
    ''' </summary>
    Public ReadOnly Property Width As Integer
        Get
            Return Right - Left
        End Get
    End Property
    Public ReadOnly Property Height As Integer
        Get
            Return Bottom - Top
        End Get
    End Property
End Structure

Namespace Utils
    ''' <summary>
    ''' The user32 and gdi32 calls that embed and capture Google Earth's window.
    ''' </summary>
    Public Class NativeMethods
        ''' <summary>
        ''' These are the standard Windows message numbers for a resize, a repaint and a menu or
        ''' control command.
        ''' </summary>
        Public Const WM_SIZE As Integer = &H5
        Public Const WM_PAINT As Integer = &HF
        Public Const WM_COMMAND As Integer = &H111
        ''' <summary>
        ''' The paint message of Google Earth's Qt window.
        ''' </summary>
        Public Const WM_QT_PAINT As Integer = &HC2DC
        ''' <summary>
        ''' HWND_TOP puts the window at the top of the Z order in SetWindowPos. SWP_FRAMECHANGED
        ''' makes SetWindowPos apply frame and style changes, which matters after SetParent moves a
        ''' window into a new parent.
        ''' </summary>
        Public Const HWND_TOP As Integer = 0
        Public Const SWP_FRAMECHANGED As Integer = &H20

        Public Declare Function ShowWindowAsync Lib "user32.dll" (ByVal hWnd As IntPtr, ByVal nCmdShow As Integer) As Boolean
        Public Declare Function GetParent Lib "user32.dll" (ByVal hWnd As IntPtr) As IntPtr
        Public Declare Function SetParent Lib "user32.dll" (ByVal hWndChild As IntPtr, ByVal hWndNewParent As IntPtr) As IntPtr
        ''' <summary>
        ''' SendMessage waits until the target window has handled the message. PostMessage only
        ''' queues it and returns at once. The two also differ in parameter types here: Integer for
        ''' SendMessage, IntPtr for PostMessage.
        ''' </summary>
        Public Declare Function SendMessage Lib "user32.dll" (ByVal hWnd As IntPtr, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer
        Public Declare Function PostMessage Lib "user32.dll" (ByVal hWnd As IntPtr, ByVal wMsg As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As Boolean
        Public Declare Function GetWindowRect Lib "user32.dll" (ByVal hWnd As IntPtr, ByRef lpRect As RECT) As Boolean
        Public Declare Function GetClientRect Lib "user32.dll" (ByVal hWnd As IntPtr, ByRef lpRect As RECT) As Boolean
        Public Declare Function SetWindowPos Lib "user32.dll" (ByVal hWnd As IntPtr, ByVal hWndInsertAfter As Integer, ByVal X As Integer, ByVal Y As Integer, ByVal cx As Integer, ByVal cy As Integer, ByVal uFlags As Integer) As Boolean
        ''' <summary>
        ''' For a capture, each handle must be freed by its own call: a DC from GetWindowDC by
        ''' ReleaseDC, a DC from CreateCompatibleDC by DeleteDC, and a bitmap from
        ''' CreateCompatibleBitmap by DeleteObject once SelectObject has swapped it back out.
        ''' </summary>
        Public Declare Function GetWindowDC Lib "user32.dll" (ByVal hWnd As IntPtr) As IntPtr
        Public Declare Function CreateCompatibleBitmap Lib "gdi32.dll" (ByVal hdc As IntPtr, ByVal nWidth As Integer, ByVal nHeight As Integer) As IntPtr
        Public Declare Function CreateCompatibleDC Lib "gdi32.dll" (ByVal hdc As IntPtr) As IntPtr
        Public Declare Function SelectObject Lib "gdi32.dll" (ByVal hdc As IntPtr, ByVal hObject As IntPtr) As IntPtr
        Public Declare Function BitBlt Lib "gdi32.dll" (ByVal hdcDest As IntPtr, ByVal nXDest As Integer, ByVal nYDest As Integer, ByVal nWidth As Integer, ByVal nHeight As Integer, ByVal hdcSrc As IntPtr, ByVal nXSrc As Integer, ByVal nYSrc As Integer, ByVal dwRop As Integer) As Boolean
        Public Declare Function DeleteDC Lib "gdi32.dll" (ByVal hdc As IntPtr) As Boolean
        Public Declare Function DeleteObject Lib "gdi32.dll" (ByVal hObject As IntPtr) As Boolean
        Public Declare Function ReleaseDC Lib "user32.dll" (ByVal hWnd As IntPtr, ByVal hdc As IntPtr) As Integer
    End Class
End Namespace
