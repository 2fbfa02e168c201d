' Hosts a running Google Earth instance inside a WPF panel in ZWCAD and imports a snapshot of its
' current view as a scaled raster image. The constructor attaches to an existing googleearth
' process or starts a new one through COM, checks its file version, waits for it to come online
' and moves its render window into Picture1. When it started the instance itself, it also restores
' the last saved camera. OK_Click captures the view to a temporary file, stores the colour choice,
' closes the container and calls InsertImage, which asks for an insertion point and sizes the
' image from the terrain latitudes at the view corners. The unit index, the colour choice and the
' last camera position persist in the current user's registry under the config path. isNew decides
' whether the process is killed on unload or the render window is handed back.
Imports System.Runtime.InteropServices
Imports dotNetAlgorithmExpress.Utils
Imports dotNetAlgorithmExpress.Utils.NativeMethods
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Forms.Integration
Imports System.Windows.Forms
Imports ZwSoft.ZwCAD.Runtime
Imports ZwSoft.ZwCAD.ApplicationServices
Imports ZwSoft.ZwCAD.Geometry
Imports ZwSoft.ZwCAD.DatabaseServices
Imports ZwSoft.ZwCAD.Colors
Imports ZwSoft.ZwCAD.EditorInput
Imports System.Threading
Imports System.Text

Partial Public Class GEViewer
    Inherits System.Windows.Controls.UserControl
    ''' <summary>
    ''' Set by the code that creates this control; OK and Cancel both close it, so it must be
    ''' assigned before either button is used.
    ''' </summary>
    Public m_Container As GeContainer      ' 定义一个发布到CAD中的panel控件
    ''' <summary>
    ''' Main Google Earth window handle; ResizeGoogleControl adjusts its outer size so the embedded
    ''' render area fits Picture1.
    ''' </summary>
    Private GEHWnd As IntPtr               ' 定义一个无符号信息用来储存GE控件程序的窗口句柄
    ''' <summary>
    ''' Render window handle that is reparented into Picture1 and copied from in getColorPic.
    ''' </summary>
    Public GEHrender As IntPtr             ' 定义一个无符号信息用来储存GE控件程序的窗口句柄
    ''' <summary>
    ''' Original parent of the render window, kept so releaseGERender can give it back to an
    ''' instance that was already running.
    ''' </summary>
    Private GEParentHrender As IntPtr
    ''' <summary>
    ''' Temp file path without extension, built in getPicture.
    ''' </summary>
    Private fname As String
    Private GEExt As EARTHLib.ViewExtentsGE ' 定义一个Google基准数据
    ''' <summary>
    ''' Earth radius in kilometres, used to turn a latitude span in degrees into a distance.
    ''' </summary>
    Private Const EARTH_RADIUS As Integer = 6371
    Private Const sGeVersionMaxSupport As String = "7.1.2.2041"

    ' Google Earth基本信息
    Private ge As EARTHLib.ApplicationGE = Nothing
    Public isGeStarted As Boolean = False
    ''' <summary>
    ''' True when this control launched Google Earth itself. Such an instance is hidden, gets the
    ''' saved camera and is killed on unload, while an attached one is only handed back its render
    ''' window.
    ''' </summary>
    Private isNew As Boolean = False
    ''' <summary>
    ''' Native check of the CAD platform's bitness; the constructor stops before touching Google
    ''' Earth when it returns True.
    ''' </summary>
    Public Declare Auto Function GetCADplatformIsX64 Lib "dotNetAppUtils.dll" () As Boolean
    ''' <summary>
    ''' True when pointers are 8 bytes, that is, when the current process is 64-bit.
    ''' </summary>
    Private Function Is64Version() As Boolean
        If Marshal.SizeOf(IntPtr.Zero) * 8 = 64 Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Splits a dotted version into four integers at its first three dots; for sGeVersionMaxSupport
    ''' the first field is 7 and the last is 2041. Returns False when there are fewer than three
    ''' dots or a piece is not numeric, and fields parsed before the failure are already written to
    ''' the ByRef outputs.
    ''' </summary>
    Private Function GetVerNumberFromVerString(ByRef sVer As String, ByRef nVer1 As Integer, ByRef nVer2 As Integer, ByRef nVer3 As Integer, ByRef nVer4 As Integer) As Boolean
        Dim nIndex As Integer = sVer.IndexOf(".", 0)
        If nIndex = -1 Then Return False
        Dim sFirstKey As String = sVer.Substring(0, nIndex)
        If IsNumeric(sFirstKey) = False Then Return False
        nVer1 = CInt(sFirstKey)

        Dim nIndex2 As Integer = sVer.IndexOf(".", nIndex + 1)
        If nIndex2 = -1 Then Return False
        Dim sSecondKey As String = sVer.Substring(nIndex + 1, nIndex2 - nIndex)
        If IsNumeric(sSecondKey) = False Then Return False
        nVer2 = CInt(sSecondKey)

        Dim nIndex3 As Integer = sVer.IndexOf(".", nIndex2 + 1)
        If nIndex3 = -1 Then
            Return False
        End If
        Dim sThirdKey As String = sVer.Substring(nIndex2 + 1, nIndex3 - nIndex2)

        If IsNumeric(sThirdKey) = False Then Return False
        nVer3 = CInt(sThirdKey)

        ' Everything after the third dot is the fourth field, so a fifth dotted part makes it
        ' non-numeric and fails the parse.
        Dim sForthKey As String = sVer.Substring(nIndex3 + 1)
        If IsNumeric(sForthKey) = False Then Return False
        nVer4 = CInt(sForthKey)
        Return True
    End Function
    ''' <summary>
    ''' This rejects only a parsed version strictly above sGeVersionMaxSupport, compared field by
    ''' field: 7.1.2.3000 is refused, 7.1.1.9999 accepted. Null or empty is refused, while a string
    ''' that fails to parse is accepted.
    ''' </summary>
    Private Function IsSupportedVersion(ByRef sCurVer As String) As Boolean
        If String.IsNullOrEmpty(sCurVer) Then Return False

        Dim nMaxVer1 As Integer = 7
        Dim nMaxVer2 As Integer = 1
        Dim nMaxVer3 As Integer = 2
        Dim nMaxVer4 As Integer = 2041

        Dim nCurVer1 As Integer = 1
        Dim nCurVer2 As Integer = 1
        Dim nCurVer3 As Integer = 1
        Dim nCurVer4 As Integer = 0
        If GetVerNumberFromVerString(sCurVer, nCurVer1, nCurVer2, nCurVer3, nCurVer4) = True Then
            Dim sMaxVer As String = sGeVersionMaxSupport
            If GetVerNumberFromVerString(sMaxVer, nMaxVer1, nMaxVer2, nMaxVer3, nMaxVer4) Then
                If (nCurVer1 > nMaxVer1) Or
                    (nCurVer1 = nMaxVer1 And nCurVer2 > nMaxVer2) Or
                    (nCurVer1 = nMaxVer1 And nCurVer2 = nMaxVer2 And nCurVer3 > nMaxVer3) Or
                    (nCurVer1 = nMaxVer1 And nCurVer2 = nMaxVer2 And nCurVer3 = nMaxVer3 And nCurVer4 > nMaxVer4) Then
                    Return False
                End If
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Fills labels, buttons and the unit list from the resource loader, with English fallbacks.
    ''' The order of Combo1 items, Inches at 0 through Kilometers at 7, is the index stored in the
    ''' registry and switched on in InsertImage.
    ''' </summary>
    Public Sub initRes()
        tbUnit.Text = FromZRX.LoadRes(250, "Picture units:")

        OK.Content = FromZRX.LoadRes(142, "OK")
        Cancel.Content = FromZRX.LoadRes(143, "Cancel")
        Combo1.Items.Add(FromZRX.LoadRes(253, "Inches"))
        Combo1.Items.Add(FromZRX.LoadRes(254, "Feet"))
        Combo1.Items.Add(FromZRX.LoadRes(255, "Yards"))
        Combo1.Items.Add(FromZRX.LoadRes(256, "Miles"))
        Combo1.Items.Add(FromZRX.LoadRes(257, "Millimeters"))
        Combo1.Items.Add(FromZRX.LoadRes(258, "Centimeters"))
        Combo1.Items.Add(FromZRX.LoadRes(259, "Meters"))
        Combo1.Items.Add(FromZRX.LoadRes(260, "Kilometers"))
        chkBW.Content = FromZRX.LoadRes(264, "Import black and white picture")
    End Sub


    ''' <summary>
    ''' Restores the unit and colour choices before starting Google Earth, so the controls are set
    ''' even when startup returns early on a 64-bit platform or after a version or launch failure.
    ''' </summary>
    Public Sub New()
        ' 此调用是 InitializeComponent() 方法所必需的。
        InitializeComponent()
        ' 在 InitializeComponent() 调用之后添加任何初始化。
        initRes()

        ' 添加单位下拉菜单
        Dim sValue As String
        Dim sBW As String
        Dim nValue As Integer

        Dim sDefaultValue As String
        Dim sConfigPath As String
        Dim sRegFldItem As String

        nValue = Microsoft.Win32.RegistryHive.CurrentUser
        sConfigPath = Utils.Utils.getConfigPath()
        sRegFldItem = "ZW_GE_UNIT"
        sValue = Regedit_Module.GetString(nValue, sConfigPath, sRegFldItem)
        ' With no stored unit, index 6 (Meters) is selected and written back so the next run finds
        ' a value.
        If (sValue Is Nothing) Or (sValue = "") Then
            Combo1.SelectedIndex = 6
            '保存到Reg
            nValue = Microsoft.Win32.RegistryHive.CurrentUser
            sRegFldItem = "ZW_GE_UNIT"
            sConfigPath = Utils.Utils.getConfigPath()
            sDefaultValue = "6"
            Regedit_Module.SetString(nValue, sConfigPath, sRegFldItem, sDefaultValue)
        Else
            ' A stored value is taken as a list index; setting it raises Combo1_SelectionChanged,
            ' which writes it to the registry again.
            Combo1.SelectedIndex = CInt(sValue)
        End If

        nValue = Microsoft.Win32.RegistryHive.CurrentUser
        sRegFldItem = "ZW_GE_BWPic"
        sConfigPath = Utils.Utils.getConfigPath()
        sBW = Regedit_Module.GetString(nValue, sConfigPath, sRegFldItem)
        ' Only an absent value or "0" leaves the box unchecked; any other stored text checks it,
        ' matching the "1"/"0" written by OK_Click.
        If (sBW Is Nothing) Or (sBW = "0") Then
            chkBW.IsChecked = False
        Else
            chkBW.IsChecked = True
        End If
        If isGeStarted = False Then
            If GetCADplatformIsX64() = True Then
                System.Windows.Forms.MessageBox.Show(FromZRX.LoadRes(373, "Sorry, Currently Google Earth Import only supports in ZWCAD 32bit."), "ZWCAD", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If
            Dim fileversion As String = Nothing
            ' 加载googleearth
            Try
                Dim proc As System.Diagnostics.Process() = Nothing
                ' An existing googleearth process is reused: its version is read from the
                ' executable, and the COM application object is fetched through GetObject on the
                ' executable path.
                If getProc(proc) Then
                    fileversion = proc(0).MainModule.FileVersionInfo.FileVersion
                    ge = DirectCast(GetObject(proc(0).MainModule.FileName), EARTHLib.ApplicationGE)
                Else
                    isNew = True
                    ' With no process running, a new instance is created from its COM class; the
                    ' process must then exist, or the user is told to start Google Earth by hand.
                    ge = DirectCast(Activator.CreateInstance(Marshal.GetTypeFromCLSID(New Guid("8097D7E9-DB9E-4AEF-9B28-61D82A1DF784"))), EARTHLib.ApplicationGE)
                    If getProc(proc) Then
                        fileversion = proc(0).MainModule.FileVersionInfo.FileVersion
                    Else
                        System.Windows.Forms.MessageBox.Show(FromZRX.LoadRes(263, "Error occurred when starting Google Earth. Please start Google Earth Manually and try again."), "ZWCAD", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        Return
                    End If
                End If
                ' A version above sGeVersionMaxSupport stops startup, and an instance started here
                ' is killed rather than left hidden.
                If Not IsSupportedVersion(fileversion) Then
                    System.Windows.Forms.MessageBox.Show(String.Format(FromZRX.LoadRes(372, "Sorry, Goolge Earth only supports the preview release ({0}) of Google Earth."), sGeVersionMaxSupport), "ZWCAD", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    If isNew Then
                        killPro()
                    End If

                    Return
                End If
            Catch ex As System.Exception ' GE Create fail
                '如果没有调用GE 则要判断是不是版本问题
                Try
                    ' When attaching failed, an unsupported version that was already read is
                    ' reported; otherwise a fresh COM instance is tried once more.
                    If (Not isNew And Not IsSupportedVersion(fileversion)) Then
                        System.Windows.Forms.MessageBox.Show(String.Format(FromZRX.LoadRes(372, "Sorry, Goolge Earth only supports the preview release ({0}) of Google Earth."), sGeVersionMaxSupport), "ZWCAD", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        Return
                    End If
                    ge = DirectCast(Activator.CreateInstance(Marshal.GetTypeFromCLSID(New Guid("8097D7E9-DB9E-4AEF-9B28-61D82A1DF784"))), EARTHLib.ApplicationGE)
                Catch ex1 As System.Exception
                    ' The second creation also failed. The message becomes the version notice when
                    ' a running process has an unsupported version, or when this control had
                    ' marked the instance as new but no process is found.
                    Dim str As String = FromZRX.LoadRes(263, "Error occurred when starting Google Earth. Please start Google Earth Manually and try again.")
                    Dim proc As System.Diagnostics.Process() = Nothing
                    If getProc(proc) Then
                        fileversion = proc(0).MainModule.FileVersionInfo.FileVersion
                        If Not IsSupportedVersion(fileversion) Then
                            str = String.Format(FromZRX.LoadRes(372, "Sorry, Goolge Earth only supports the preview release ({0}) of Google Earth."), sGeVersionMaxSupport)
                            If isNew Then
                                killPro()
                            End If
                        End If
                    Else
                        If isNew Then
                            str = String.Format(FromZRX.LoadRes(372, "Sorry, Goolge Earth only supports the preview release ({0}) of Google Earth."), sGeVersionMaxSupport)
                        End If
                    End If
                    System.Windows.Forms.MessageBox.Show(str, "ZWCAD", MessageBoxButtons.OK, MessageBoxIcon.Information)

                    Return
                End Try
            End Try
            GEHWnd = ge.GetMainHwnd()   '获取GE主窗口句柄
            If isNew Then ShowWindowAsync(GEHWnd, 0)     '隐藏google ge前端窗口
            ' 判断网络状态
            Dim i As Integer = 0
            ' The IsOnline wait runs only when the system reports a connected state.
            If (FromZRX.InternetGetConnectedState(i, 0)) Then
                ' This waits on the UI thread until IsOnline becomes nonzero, for at most 30
                ' seconds, and then goes on as when there is no connection.
                Dim waited As Integer = 0
                While ge.IsOnline = 0 AndAlso waited < 30000
                    Thread.Sleep(100)
                    waited += 100
                End While

            Else
                ' Without a network connection, a fixed one-second pause replaces the online wait.
                Thread.Sleep(1000)
            End If
            isGeStarted = True

            GEHrender = ge.GetRenderHwnd()  ' 获取到GE控件的主窗口句柄
            ' The render window's current parent is saved before SetParent moves it into Picture1,
            ' so releaseGERender can restore it.
            GEParentHrender = GetParent(GEHrender)
            SetParent(GEHrender, Picture1.Handle.ToInt32())   ' 嵌套google earth到本地窗口

            ' Sizes the embedded view once now; later size changes go through
            ' UserControl_SizeChanged.
            ResizeGoogleControl()
            If isNew Then
                nValue = Microsoft.Win32.RegistryHive.CurrentUser
                sConfigPath = Utils.Utils.getConfigPath()
                sRegFldItem = "FocusPointLatitude"
                ' The last camera saved by getPicture is restored only for an instance started
                ' here, so an already running Google Earth keeps the user's view.
                Dim lat As Double = CDbl(Regedit_Module.GetString(nValue, sConfigPath, sRegFldItem))
                nValue = Microsoft.Win32.RegistryHive.CurrentUser
                sRegFldItem = "FocusPointLongitude"
                sConfigPath = Utils.Utils.getConfigPath()
                Dim lng As Double = CDbl(Regedit_Module.GetString(nValue, sConfigPath, sRegFldItem))
                nValue = Microsoft.Win32.RegistryHive.CurrentUser
                sRegFldItem = "Range"
                sConfigPath = Utils.Utils.getConfigPath()
                Dim range As Double = CDbl(Regedit_Module.GetString(nValue, sConfigPath, sRegFldItem))
                ' A zero in any of the three values leaves Google Earth's own view. Otherwise the
                ' camera is aimed at the saved point and range, looking straight down and facing
                ' north.
                If lat <> 0 And lng <> 0 And range <> 0 Then
                    Dim mycam As New EARTHLib.CameraInfoGE()
                    mycam = ge.GetCamera(1)
                    mycam.FocusPointLongitude = lng
                    mycam.FocusPointLatitude = lat
                    mycam.Range = range
                    mycam.Azimuth = 0
                    mycam.Tilt = 0
                    mycam.FocusPointAltitudeMode = EARTHLib.AltitudeModeGE.RelativeToGroundAltitudeGE
                    ge.SetCamera(mycam, 1000)
                End If

            End If
        End If
    End Sub

    ''' <summary>
    ''' Makes the main window just large enough for its render area to match Picture1, by adding the
    ''' difference between the main window's outer size and the render client size to Picture1's
    ''' size. For example, a 1020x780 window with a 1000x700 render area gives offsets 20 and 80, so
    ''' a 600x400 Picture1 yields a 620x480 window.
    ''' </summary>
    Private Sub ResizeGoogleControl()
        SendMessage(GEHWnd, WM_COMMAND, WM_PAINT, 0)
        PostMessage(GEHWnd, WM_QT_PAINT, 0, 0)

        Dim wnd1 As New RECT
        GetWindowRect(GEHWnd, wnd1)
        Dim wnd2 As New RECT
        GetClientRect(GEHrender, wnd2)
        Dim widthOffset As Integer = wnd1.Width - wnd2.Width
        Dim heightOffset As Integer = wnd1.Height - wnd2.Height
        Dim newWidth As Integer = Picture1.Width + widthOffset
        Dim newHeight As Integer = Picture1.Height + heightOffset
        SetWindowPos(GEHWnd, HWND_TOP, 0, 0, newWidth, newHeight, SWP_FRAMECHANGED)

        SendMessage(GEHWnd, WM_COMMAND, WM_SIZE, 0)
    End Sub

    ''' <summary>
    ''' Returns True and fills proc with every process named googleearth when at least one exists;
    ''' otherwise proc is left unchanged. Callers use only the first entry.
    ''' </summary>
    Private Function getProc(ByRef proc() As Process) As Boolean
        Dim isExit As Boolean = False
        If (System.Diagnostics.Process.GetProcessesByName("googleearth").Length > 0) Then
            proc = System.Diagnostics.Process.GetProcessesByName("googleearth")
            isExit = True
        End If
        Return isExit
    End Function

    ''' <summary>
    ''' Kills every process named googleearth, not just the one this control created.
    ''' </summary>
    Private Sub killPro()
        Dim proc As System.Diagnostics.Process() = Nothing
        If getProc(proc) Then
            For i = 0 To proc.Length - 1
                proc(i).Kill()
            Next
        End If
        proc = Nothing
    End Sub

    ''' <summary>
    ''' Only an instance that was already running gets its render window back; one started here is
    ''' killed on unload instead.
    ''' </summary>
    Public Sub releaseGERender()
        If isNew = False Then SetParent(GEHrender, GEParentHrender)   ' 释放嵌套google earth到本地窗口
    End Sub

    Private Sub UserControl_Unloaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.Unloaded
        If isNew Then killPro()
    End Sub

    Private Sub UserControl_SizeChanged(ByVal sender As Object, ByVal e As System.Windows.SizeChangedEventArgs) Handles Me.SizeChanged
        ResizeGoogleControl()
    End Sub

    ''' <summary>
    ''' The screenshot is taken while the panel still shows the view, and the panel is closed before
    ''' InsertImage prompts in the CAD editor for an insertion point.
    ''' </summary>
    Private Sub OK_Click(sender As Object, e As RoutedEventArgs) Handles OK.Click
        ' 1、获取要导出的图片
        Dim exportFilePath As String = ""
        getPicture(exportFilePath)
        '2、保存 单色、 彩色的选择
        Dim sValue As String
        If chkBW.IsChecked Then
            sValue = "1"
        Else
            sValue = "0"
        End If
        Dim nValue As Integer = Microsoft.Win32.RegistryHive.CurrentUser
        Dim sConfigPath As String = Utils.Utils.getConfigPath()
        Dim sRegFldItem As String = "ZW_GE_BWPic"
        Regedit_Module.SetString(nValue, sConfigPath, sRegFldItem, sValue)
        ' 3、关闭wpf 

        m_Container.Close()

        ' 4、导入到zwcad 中
        InsertImage(exportFilePath)
    End Sub
    ''' <summary>
    ''' This copies a Picture1-sized block from the top-left of the render window.
    ''' </summary>
    Private Sub getColorPic(ByRef expFName As Object)
        Dim Width As Integer = Picture1.Width
        Dim Height As Integer = Picture1.Height
        Dim p As System.Drawing.Point
        p = Picture1.PointToScreen(Picture1.Location)
        Dim left As Integer = p.X
        Dim top As Integer = p.Y
        Dim hWnd As IntPtr = GEHrender
        If hWnd <> IntPtr.Zero Then
            ' The render window's DC is copied from its origin into a memory bitmap of Picture1's
            ' size, which is then saved to the given path.
            Dim hdcSrc As IntPtr = GetWindowDC(hWnd)
            Dim hBitMap As IntPtr = CreateCompatibleBitmap(hdcSrc, Width, Height)
            Dim hdcDest As IntPtr = CreateCompatibleDC(hdcSrc)
            SelectObject(hdcDest, hBitMap)
            BitBlt(hdcDest, 0, 0, Width, Height, hdcSrc, 0, 0, System.Drawing.CopyPixelOperation.SourceCopy)
            '以下代码主要用于保存图片
            Using bitmap As System.Drawing.Bitmap = System.Drawing.Image.FromHbitmap(hBitMap)
                bitmap.Save(CStr(expFName))
                ' The window DC, the memory DC and the bitmap handle are released only after the
                ' file is written.
                ReleaseDC(hWnd, hdcSrc)
                DeleteDC(hdcDest)
                DeleteObject(hBitMap)
            End Using
        End If

    End Sub
    ''' <summary>
    ''' Writes the current view to a new temporary file and returns its path in expFName.
    ''' Black-and-white uses Google Earth's own JPEG screenshot, and colour copies the render window
    ''' to a PNG. It also stores the camera focus and range for the next new instance.
    ''' </summary>
    Private Sub getPicture(ByRef expFName As String)
        Dim cam As EARTHLib.CameraInfoGE = ge.GetCamera(1)
        ' A view turned from north or tilted by more than 0.00001 is offered a reset; the capture
        ' goes ahead either way.
        If (Math.Abs(cam.Azimuth) > 0.00001 Or cam.Tilt > 0.00001) Then
            If Microsoft.VisualBasic.vbYes = MsgBox(FromZRX.LoadRes(261, "Your view in Google Earth is not regular. The result will be unexpected. Do you want to adjust?"), Microsoft.VisualBasic.MsgBoxStyle.YesNo, FromZRX.LoadRes(262, "ZW_GE_Tool")) Then
                cam.Azimuth = 0
                cam.Tilt = 0
                cam.FocusPointAltitudeMode = EARTHLib.AltitudeModeGE.RelativeToGroundAltitudeGE
                ge.SetCamera(cam, 1000)
            End If
        End If
        Dim sConfigPath As String
        Dim rValue As Integer
        Dim sRegFldItem As String
        '记录视阈
        ' 1、获取当前视阈
        rValue = Microsoft.Win32.RegistryHive.CurrentUser
        sRegFldItem = "FocusPointLatitude"
        sConfigPath = Utils.Utils.getConfigPath()
        ' Latitude, longitude and range come from the camera read at the start, whose reset
        ' changed only azimuth and tilt, and the constructor reads them back.
        Regedit_Module.SetString(rValue, sConfigPath, sRegFldItem, cam.FocusPointLatitude)

        rValue = Microsoft.Win32.RegistryHive.CurrentUser
        sRegFldItem = "FocusPointLongitude"
        sConfigPath = Utils.Utils.getConfigPath()
        Regedit_Module.SetString(rValue, sConfigPath, sRegFldItem, cam.FocusPointLongitude)

        rValue = Microsoft.Win32.RegistryHive.CurrentUser
        sRegFldItem = "Range"
        sConfigPath = Utils.Utils.getConfigPath()
        Regedit_Module.SetString(rValue, sConfigPath, sRegFldItem, cam.Range)

        Dim tempPicPath As String = System.IO.Path.GetTempPath
        Dim n As Integer = 0
        Dim fileExt As String

        If chkBW.IsChecked Then
            fileExt = ".jpg"
        Else
            fileExt = ".png"
        End If

        ' Counts up from 0 until no file with the chosen extension exists. With ZW_GE_0.png and
        ' ZW_GE_1.png in the temp folder, a colour capture gets ZW_GE_2.png.
        fname = tempPicPath + "ZW_GE_" + CStr(n)
        While Dir(fname + fileExt) <> ""
            n = n + 1
            fname = tempPicPath + "ZW_GE_" + CStr(n)
        End While
        Thread.Sleep(100)
        expFName = fname + fileExt
        If chkBW.IsChecked Then
            ge.SaveScreenShot(expFName, 100)
        Else
            getColorPic(expFName)
        End If


    End Sub
    ''' <summary>
    ''' Stores the selected index as text under ZW_GE_UNIT as soon as it changes, so the unit
    ''' persists even when the dialog is cancelled.
    ''' </summary>
    Private Sub Combo1_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles Combo1.SelectionChanged
        Dim sValue As String
        Dim nValue As Integer
        Dim sConfigPath As String
        Dim sRegFldItem As String

        '保存到Reg
        nValue = Microsoft.Win32.RegistryHive.CurrentUser
        sRegFldItem = "ZW_GE_UNIT"
        sConfigPath = Utils.Utils.getConfigPath()
        sValue = Combo1.SelectedIndex
        Regedit_Module.SetString(nValue, sConfigPath, sRegFldItem, sValue)

        Combo1.SelectedIndex = CInt(sValue)

    End Sub

    ''' <summary>
    ''' Adds the captured file to the drawing as a raster image at a point the user picks, sizes it
    ''' in the chosen unit, tags it with coordinates and zooms to it. acPt3dOrg, acVecU and acVecV
    ''' are declared outside the transaction so the zoom after it can use them.
    ''' </summary>
    Private Sub InsertImage(ByVal expFName As String)
        ' Get the current document and database
        Dim acDoc As Document = ZwSoft.ZwCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument
        Dim acCurDb As Database = acDoc.Database
        Dim acPt3dOrg As Point3d
        Dim acVecU As Vector3d
        Dim acVecV As Vector3d

        ' Lock the new document
        Using acLckDoc As DocumentLock = acDoc.LockDocument()
            ' Start a transaction
            Using acTrans As Transaction = acCurDb.TransactionManager.StartTransaction()
                ' Get or create the NOD
                Dim acImgDctID As ObjectId

                ' Get the image dictionary
                acImgDctID = RasterImageDef.GetImageDictionary(acCurDb)

                ' Check whether image dictionary exists
                If acImgDctID.IsNull Then
                    ' Create image dictionary if it does not exist
                    acImgDctID = RasterImageDef.CreateImageDictionary(acCurDb)
                End If

                ' Open image dictionary for read
                Dim acImgDict As DBDictionary = acTrans.GetObject(acImgDctID,
                    OpenMode.ForRead)

                ' Initialize the image definition object
                Dim acRasterDef As New RasterImageDef()

                ' Set image file name
                acRasterDef.SourceFileName = expFName
                ' Load the image to memory
                acRasterDef.Load()
                ' Upgrade open image dictionary
                acImgDict.UpgradeOpen()

                ' Set image definition to the image dictionary
                Dim acImgDefId As ObjectId

                ' The dictionary key is the file name without folder or extension, such as
                ' ZW_GE_2.
                Dim tempFName As String = Path.GetFileNameWithoutExtension(expFName)
                acImgDefId = acImgDict.SetAt(tempFName, acRasterDef)

                ' Add image dictionary to the transaction
                acTrans.AddNewlyCreatedDBObject(acRasterDef, True)

                ' Create a raster image object
                Dim acRaster As New RasterImage()

                ' Set the image definition Id
                acRaster.ImageDefId = acImgDefId

                '  Get user to input the insertion point of the raster image
                Dim acPtOpt As New PromptPointOptions(vbLf + "Specify the insert point:")
                Dim acPtRes As PromptPointResult = acDoc.Editor.GetPoint(acPtOpt)

                ' If user cancels operation, exit the function
                If acPtRes.Status <> PromptStatus.OK Then
                    ' Leaving here disposes the transaction without Commit, so neither the image
                    ' definition nor the entity is added, and no zoom happens.
                    Exit Sub
                End If

                ' Set orientation and size of the raster image
                acPt3dOrg = acPtRes.Value

                ' Kilometres per degree of latitude
                Dim kmPerDegree As Double = EARTH_RADIUS * Math.PI / 180
                ' kmPerDegree is 6371 × π / 180, about 111.19 km.
                Dim imageScale As Double
                ' The two terrain probes sit at (-1, -1) and (1, 1) in normalised screen
                ' coordinates, the view's lower-left and upper-right corners. Their latitude
                ' difference in degrees times kmPerDegree gives the picture height in kilometres.
                ' tempPt is also the point whose coordinates are tagged onto the image below.
                Dim tempPt As EARTHLib.PointOnTerrainGE = ge.GetPointOnTerrainFromScreenCoords(-1, -1)
                imageScale = (ge.GetPointOnTerrainFromScreenCoords(1, 1).Latitude - tempPt.Latitude) * kmPerDegree

                ' Converts kilometres to the unit at Combo1's index, in the order set by initRes;
                ' index 7, Kilometers, has no case and stays as is. For example, a span of 0.01
                ' degrees is about 1.112 km, which becomes about 1111.9 drawing units in Meters or
                ' about 0.691 in Miles.
                Select Case Combo1.SelectedIndex
                    Case 0
                        imageScale *= 39370.0787
                    Case 1
                        imageScale *= 3280.8399
                    Case 2
                        imageScale *= 1093.6133
                    Case 3
                        imageScale *= 0.621371192
                    Case 4
                        imageScale *= 1000000
                    Case 5
                        imageScale *= 100000
                    Case 6
                        imageScale *= 1000
                End Select

                ' The image height equals imageScale and the width follows the pixel aspect ratio.
                ' An 800x600 capture with imageScale 1111.9 spans about 1482.5 by 1111.9 units.
                Dim aspectRatio = acRaster.ImageWidth / acRaster.ImageHeight
                acVecU = New Vector3d(aspectRatio * imageScale, 0, 0)
                acVecV = New Vector3d(0, imageScale, 0)

                ' Get the UCS matrix used to represent orientation
                ' of the raster image
                acRaster.Orientation = New CoordinateSystem3d(acPt3dOrg, acVecU, acVecV)

                ' Add the raster image to the drawing
                Dim acBlkTbl As BlockTable
                acBlkTbl = acTrans.GetObject(acCurDb.BlockTableId,
                    OpenMode.ForRead)

                Dim acBlkTblRec As BlockTableRecord
                acBlkTblRec = acTrans.GetObject(acBlkTbl(BlockTableRecord.ModelSpace),
                    OpenMode.ForWrite)
                acBlkTblRec.AppendEntity(acRaster)

                ' Add new object to the transaction
                acTrans.AddNewlyCreatedDBObject(acRaster, True)
                ' The application name must exist in the RegAppTable before XData that uses it is
                ' attached; it is added only on the first import into a drawing.
                Dim rid As RegAppTable = acTrans.GetObject(acCurDb.RegAppTableId, OpenMode.ForWrite)
                Dim rname As String = "ZW_GE_DATA"
                Dim r As New RegAppTableRecord()
                r.Name = rname
                If Not rid.Has(rname) Then
                    rid.Add(r)
                    acTrans.AddNewlyCreatedDBObject(r, True)
                End If
                ' The XData holds the app name, the latitude and longitude of the view's
                ' lower-left terrain point as reals, and the unit index as a 16-bit integer.
                acRaster.XData = New ResultBuffer(New TypedValue(1001, rname), New TypedValue(1040, tempPt.Latitude), New TypedValue(1040, tempPt.Longitude), New TypedValue(1070, Combo1.SelectedIndex))
                ' Save changes and dispose of the transaction
                acTrans.Commit()
            End Using
        End Using

        ' zcadApp is typed as Object, so ZoomWindow is bound at run time. The zoom window runs
        ' from the insertion point to the corner offset by the image width and height.
        Dim zcadApp As Object = ZwSoft.ZwCAD.ApplicationServices.Application.ZcadApplication
        Dim llowerLeft = New Double() {acPt3dOrg.X, acPt3dOrg.Y, 0}
        Dim lupperRight = New Double() {acPt3dOrg.X + acVecU.X, acPt3dOrg.Y + acVecV.Y, 0}
        zcadApp.ZoomWindow(llowerLeft, lupperRight)


    End Sub

    ''' <summary>
    ''' Closes the panel without capturing; the unit choice was already saved when it changed.
    ''' </summary>
    Private Sub Cancel_Click(sender As Object, e As RoutedEventArgs) Handles Cancel.Click
        m_Container.Close()
    End Sub

    ''' <summary>
    ''' Levels the camera by clearing its tilt while keeping heading, focus and range.
    ''' </summary>
    Public Sub setUp()
        Dim mycam As EARTHLib.CameraInfoGE = ge.GetCamera(1)
        mycam.Tilt = 0
        mycam.FocusPointAltitudeMode = EARTHLib.AltitudeModeGE.RelativeToGroundAltitudeGE
        ge.SetCamera(mycam, 1000)
    End Sub

    ''' <summary>
    ''' Turns the view to face north by clearing the azimuth, keeping tilt, focus and range.
    ''' </summary>
    Public Sub setNorth()
        Dim mycam As EARTHLib.CameraInfoGE = ge.GetCamera(1)
        mycam.Azimuth = 0
        mycam.FocusPointAltitudeMode = EARTHLib.AltitudeModeGE.RelativeToGroundAltitudeGE
        ge.SetCamera(mycam, 1000)
    End Sub

End Class
