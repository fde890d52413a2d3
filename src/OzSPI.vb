' Loads image-decoding plug-in DLLs with the .spi extension from a folder under the application's
' startup path, and uses them to turn image files into Bitmap objects. The constructor collects
' the plug-in files. GetCorrespondingType then loads each file through _InzSpi, asks for its API
' version and extension list, and records which file serves each extension. GetPicture reloads the
' recorded plug-in, has it decode the file into unmanaged DIB memory, and copies that into a
' managed Bitmap. _hSpi and the four delegate fields are shared state set by _InzSpi, so it must
' run before any delegate is invoked.
Imports System.Drawing
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Public Class OzSpi
    <DllImportAttribute("kernel32", EntryPoint:="LoadLibrary")> _
    Private Shared Function LoadLibrary(lpLibFileName As String) As IntPtr
    End Function

    <DllImportAttribute("kernel32", EntryPoint:="FreeLibrary")> _
    Private Shared Function FreeLibrary(hLibModule As IntPtr) As Boolean
    End Function

    <DllImportAttribute("kernel32", EntryPoint:="GetProcAddress", CharSet:=CharSet.Ansi)> _
    Private Shared Function getProcAddress(hModule As IntPtr, lpProcName As String) As IntPtr
    End Function
    ''' <summary>
    ''' Resolves an export by name and wraps it in a delegate of methodType. A missing export yields
    ''' Nothing rather than an exception, so a later Invoke on that delegate raises a null
    ''' reference.
    ''' </summary>
    Private Shared Function getProcAddress(methodType As Type, handle As IntPtr, methodName As String) As [Delegate]
        Dim methodAddress = getProcAddress(handle, methodName)
        If methodAddress <> IntPtr.Zero Then Return Marshal.GetDelegateForFunctionPointer(methodAddress, methodType)
        Return Nothing
    End Function

    Private _hSpi As IntPtr = IntPtr.Zero
    Private _FileName As String
    Private _CorrespondingTypes As String()
    Private _SpiNames() As String
    Private _BMP As Bitmap = Nothing
    Private _CTCount As Integer
    ''' <summary>
    ''' Maps a lower-cased extension with its leading dot, such as ".jpg", to the full path of the
    ''' first plug-in file that declared it. GetPicture looks files up here.
    ''' </summary>
    Private _SpiCatalog As New Generic.Dictionary(Of String, String)
    ''' <summary>
    ''' Holds every extension collected, in scan order and possibly repeated across plug-ins. It is
    ''' Nothing when the constructor exits early, and a single empty string when plug-ins were
    ''' scanned but none gave a type.
    ''' </summary>
    Public ReadOnly Property CorrespondingType As String()
        Get
            Return _CorrespondingTypes
        End Get
    End Property
    Public Sub New(_SearchDirectory As String)
        Try
            ' An empty argument falls back to "\spi", and a missing leading backslash is added, so
            ' "plugins" becomes StartupPath & "\plugins".
            If _SearchDirectory = "" Then _SearchDirectory = "\spi"
            If _SearchDirectory.StartsWith("\") = False Then _SearchDirectory = "\" & _SearchDirectory
            Dim fnDirectory As String = Application.StartupPath & _SearchDirectory
            ' Leaving here keeps the catalog empty, so every later GetPicture call returns
            ' Nothing.
            If Directory.Exists(fnDirectory) = False Then Exit Sub
            ' Subfolders are searched too; the order of the returned files decides which plug-in
            ' wins a shared extension.
            _SpiNames = Directory.GetFiles(fnDirectory, "*.spi", IO.SearchOption.AllDirectories)
            If _SpiNames.Length = 0 Then Exit Sub
            GetCorrespondingType()
        Catch ex As Exception
            _LogOut(ex)
        End Try
    End Sub

    Private Sub GetCorrespondingType()
        Try
            ' The empty placeholder and a _CTCount of -1 let the first type found land at index 0,
            ' overwriting the placeholder.
            ReDim Me._CorrespondingTypes(0)
            Me._CorrespondingTypes(0) = ""
            _CTCount = -1
            _SpiCatalog.Clear()
            If _SpiNames.Length = 0 Then Exit Sub
            ' If _InzSpi throws for one file, the exception leaves the loop for the Catch below,
            ' so later files are not scanned.
            For i As Integer = 0 To _SpiNames.Length - 1
                _InzSpi(_SpiNames(i))
                ' Only plug-ins reporting "00IN" are catalogued. A file without a GetPluginInfo
                ' export gets an empty string here, because GetPluginInfo logs the null reference
                ' and returns "".
                If GetPluginInfo(GetInfomation.ApiVersion) = "00IN" Then
                    Dim [cType] As String = GetPluginInfo(GetInfomation.CorrespondingType)
                    If [cType] <> "" Then
                        Dim ctArr As String() = [cType].Split(";"c)
                        Dim cTypeTemp As String
                        For j As Integer = 0 To ctArr.Length - 1
                            ' Example: "*.JPG;*.jpeg" gives ".jpg" and ".jpeg", while "*.*"
                            ' shrinks to "." and is skipped by the test below.
                            cTypeTemp = Trim(ctArr(j)).Replace("*", "").Replace(";", "").ToLower
                            If cTypeTemp <> "" AndAlso cTypeTemp <> "." Then
                                _CTCount += 1
                                ReDim Preserve _CorrespondingTypes(_CTCount)
                                _CorrespondingTypes(_CTCount) = cTypeTemp
                                ' The first plug-in wins. Later ones with the same extension still
                                ' add it to the array, but not to the catalog.
                                If Not _SpiCatalog.ContainsKey(cTypeTemp) Then _SpiCatalog.Add(cTypeTemp, _SpiNames(i))
                            End If
                        Next
                    End If
                End If
                ' Each plug-in is unloaded right after it is queried, so none stays loaded between
                ' calls.
                FreeLibrary(_hSpi)
                _hSpi = IntPtr.Zero
            Next
        Catch ex As Exception
            _LogOut(ex)
        End Try
    End Sub

    Private _GetPluginInfo As _DlgSpiGetPluginInfo
    Private _IsSupported As _DlgSpiIsSupported
    Private _GetPictureInfo As _DlgSpiGetPictureInfo
    Private _GetPicture As _DlgSpiGetPicture
    ''' <summary>
    ''' Overwrites _hSpi and all four delegates; the caller must free the handle. LoadLibrary
    ''' returning zero and missing exports raise no error here; they surface later as null
    ''' delegates.
    ''' </summary>
    Private Sub _InzSpi(_FileName As String)
        Try
            _hSpi = LoadLibrary(_FileName)
            _GetPluginInfo = DirectCast(getProcAddress(GetType(_DlgSpiGetPluginInfo), _hSpi, "GetPluginInfo"), _DlgSpiGetPluginInfo)
            _IsSupported = DirectCast(getProcAddress(GetType(_DlgSpiIsSupported), _hSpi, "IsSupported"), _DlgSpiIsSupported)
            _GetPictureInfo = DirectCast(getProcAddress(GetType(_DlgSpiGetPictureInfo), _hSpi, "GetPictureInfo"), _DlgSpiGetPictureInfo)
            _GetPicture = DirectCast(getProcAddress(GetType(_DlgSpiGetPicture), _hSpi, "GetPicture"), _DlgSpiGetPicture)
        Catch ex As Exception
            Throw New Exception("initialize SusiePlugin failed.")
        End Try
    End Sub

    ''' <summary>
    ''' The plug-in writes at most this many bytes, terminator included, so longer info strings are
    ''' cut.
    ''' </summary>
    Private Const bufferSize As Integer = 128
    Private Enum GetInfomation As Integer
        ApiVersion = 0
        PluginInfo
        CorrespondingType
        CorrespondingTypeName
    End Enum
    Private Enum ApiVersionInfomation As Integer
        _00IN = 0
        _00IM
        _00XN
        _00XM
        _00AN
        _00AM
        _00CN
        _00EN
        NotFound
    End Enum

    ''' <summary>
    ''' Only ApiVersion and CorrespondingType are queried; other values return "" without calling
    ''' the plug-in, while the Finally still frees the buffer. The answer is read as a
    ''' null-terminated ANSI string.
    ''' </summary>
    Private Function GetPluginInfo(_Info As GetInfomation) As String
        Dim lpPluginInfo As IntPtr = Marshal.AllocHGlobal(bufferSize)
        Dim Pi As String = ""
        Try
            Select Case _Info
                Case GetInfomation.ApiVersion
                    _GetPluginInfo.Invoke(GetInfomation.ApiVersion, lpPluginInfo, bufferSize)
                Case GetInfomation.CorrespondingType
                    _GetPluginInfo.Invoke(GetInfomation.CorrespondingType, lpPluginInfo, bufferSize)
                Case Else : Return ""
            End Select
            Pi = Marshal.PtrToStringAnsi(lpPluginInfo)
        Catch ex As Exception
            _LogOut(ex)
        Finally
            Marshal.FreeHGlobal(lpPluginInfo)
        End Try
        Return Pi
    End Function
    ''' <summary>
    ''' Pack:=1 and the field order fix the byte layout the plug-in fills in, with no padding
    ''' between the Short fields and hInfo.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=1, CharSet:=CharSet.Ansi)> _
    Private Structure PictureInfo
        Dim left As Integer
        Dim top As Integer
        Dim width As Integer
        Dim height As Integer
        Dim x_density As Short
        Dim y_density As Short
        Dim colorDepth As Short
        Dim hInfo As IntPtr
    End Structure
    <StructLayout(LayoutKind.Sequential, Pack:=1)> _
    Private Structure BITMAPINFOHEADER
        Private biSize As UInteger
        Private biWidth As Integer
        Private biHeight As Integer
        Private biPlanes As UShort
        Private biBitCount As UShort
        Private biCompression As UInteger
        Private biSizeImage As UInteger
        Private biXPelsPerMeter As Integer
        Private biYPelsPerMeter As Integer
        Private biClrUsed As UInteger
        Private biClrImportant As UInteger
    End Structure
    <StructLayout(LayoutKind.Sequential, Pack:=1)> _
    Private Structure RGBQUAD
        Dim rgbBlue As Byte
        Dim rgbGreen As Byte
        Dim rgbRed As Byte
        Dim rgbReserved As Byte
    End Structure

    ''' <summary>
    ''' The fixed 256-entry table makes PtrToStructure always read the header plus 256 color
    ''' entries. GetPicture uses only as many entries as the new Bitmap's palette has.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=1)> _
    Private Structure BITMAPINFO
        Dim bmiHeader As BITMAPINFOHEADER
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=256)> _
        Public bmiColors() As RGBQUAD
    End Structure


    Public Function GetPicture(_FileName As String) As Bitmap
        ' These locals, including a _BMP that hides the field of the same name, are declared
        ' outside the Try so that the Finally can free the plug-in's buffers.
        Dim PInfo As New PictureInfo, BitmapInfoStructure, BitmapStructure As IntPtr, bitmapSize As Integer, _BMP As Bitmap
        Try
            ' GetExtension keeps the dot, which matches catalog keys such as ".png". A name with
            ' no extension gives "" and falls through to Nothing.
            Dim Ext As String = Path.GetExtension(_FileName).ToLower
            If _SpiCatalog.ContainsKey(Ext) Then
                Dim _fn As String = _SpiCatalog(Ext)
                _InzSpi(_fn)
                ' Any nonzero result from either call counts as failure; the exception is logged
                ' below and Nothing is returned.
                If _GetPictureInfo.Invoke(_FileName, 0, 0, PInfo) <> 0 Then Throw New Exception("get picture failed.")
                If _GetPicture.Invoke(_FileName, 0, 0, BitmapInfoStructure, BitmapStructure, Nothing, 0) <> 0 Then Throw New Exception("get picture failed.")
                ' The returned handle is read as a pointer to the BITMAPINFO data, which is then
                ' copied into a managed structure.
                Dim BMPInfo As BITMAPINFO = CType(Marshal.PtrToStructure(Marshal.ReadIntPtr(BitmapInfoStructure), GetType(BITMAPINFO)), BITMAPINFO)
                ' Depths 32, 24, 16, 8 and 4 map to matching formats; any other value, including
                ' 1, gets a 1-bit indexed Bitmap.
                If PInfo.colorDepth = 32 Then
                    _BMP = New Bitmap(PInfo.width, PInfo.height, Imaging.PixelFormat.Format32bppRgb)
                ElseIf PInfo.colorDepth = 24 Then
                    _BMP = New Bitmap(PInfo.width, PInfo.height, Imaging.PixelFormat.Format24bppRgb)
                ElseIf PInfo.colorDepth = 16 Then
                    _BMP = New Bitmap(PInfo.width, PInfo.height, Imaging.PixelFormat.Format16bppRgb555)
                ElseIf PInfo.colorDepth = 8 Then
                    _BMP = New Bitmap(PInfo.width, PInfo.height, Imaging.PixelFormat.Format8bppIndexed)
                ElseIf PInfo.colorDepth = 4 Then
                    _BMP = New Bitmap(PInfo.width, PInfo.height, Imaging.PixelFormat.Format4bppIndexed)
                Else
                    _BMP = New Bitmap(PInfo.width, PInfo.height, Imaging.PixelFormat.Format1bppIndexed)
                End If
                Dim Pal As Imaging.ColorPalette = _BMP.Palette
                ' Only indexed formats have entries: 256 for 8-bit, 16 for 4-bit and 2 for 1-bit.
                ' Each entry takes its red, green and blue from the DIB color table.
                If Pal.Entries.Length > 0 Then
                    For i As Integer = 0 To Pal.Entries.Length - 1
                        Pal.Entries(i) = Color.FromArgb(BMPInfo.bmiColors(i).rgbRed, BMPInfo.bmiColors(i).rgbGreen, BMPInfo.bmiColors(i).rgbBlue)
                    Next
                    _BMP.Palette = Pal
                End If
                Dim m_bmdt As System.Drawing.Imaging.BitmapData = _BMP.LockBits(New Rectangle(Point.Empty, _BMP.Size), Imaging.ImageLockMode.ReadWrite, _BMP.PixelFormat)
                ' Whole rows: a DIB's rows, like the Bitmap's (Stride), are padded to a multiple of 4 bytes.
                bitmapSize = m_bmdt.Stride * PInfo.height
                ' Example: 101 pixels wide at 24 bits is 303 bytes, padded to a stride of 304, so
                ' 50 rows need 15200 bytes.
                Dim bitmapBytes(bitmapSize - 1) As Byte
                ' Reads the pixel pointer behind the returned handle and copies stride times
                ' height bytes, relying on the DIB rows having the same padded width as the
                ' Bitmap's stride.
                Marshal.Copy(Marshal.ReadIntPtr(BitmapStructure), bitmapBytes, 0, bitmapBytes.Length)
                Marshal.Copy(bitmapBytes, 0, m_bmdt.Scan0, bitmapBytes.Length)
                _BMP.UnlockBits(m_bmdt)
                ' Rows are copied in stored order, and a DIB with positive height stores its
                ' bottom row first, so the flip turns the image upright.
                _BMP.RotateFlip(RotateFlipType.RotateNoneFlipY)
                Return _BMP
            End If
        Catch ex As Exception
            _LogOut(ex)
        Finally
            ' Runs on success and on failure alike, freeing the buffers the plug-in handed back,
            ' then the plug-in itself.
            Marshal.FreeHGlobal(PInfo.hInfo)
            Marshal.FreeHGlobal(BitmapStructure)
            Marshal.FreeHGlobal(BitmapInfoStructure)
            FreeLibrary(_hSpi)
            _hSpi = IntPtr.Zero
        End Try
        ' Reached when no plug-in serves the extension, or after a logged failure.
        Return Nothing
    End Function

    Public Sub _LogOut(_OutEx As Exception)
        Try
            ' Append is False, so each call replaces Err.log and only the latest error survives;
            ' the text is written in code page 932. Any error while logging is swallowed.
            Using SW As New StreamWriter(Application.StartupPath & "\Err.log", False, System.Text.Encoding.GetEncoding(932))
                SW.WriteLine(Now.ToString)
                SW.WriteLine(_OutEx.ToString)
            End Using
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' These signatures must match the plug-in exports exactly. File names are passed as ANSI
    ''' strings, and GetPicture's two handles come back through its ByRef arguments.
    ''' </summary>
    Private Delegate Function _DlgSpiGetPluginInfo(infono As Integer, buf As IntPtr, buflen As Integer) As Integer
    Private Delegate Function _DlgSpiIsSupported(<MarshalAs(UnmanagedType.LPStr)> filename As String, dw As IntPtr) As Integer

    Private Delegate Function _DlgSpiGetPictureInfo(<MarshalAs(UnmanagedType.LPStr)> buf As String, len As Integer, flag As UInt32, ByRef lpInfo As PictureInfo) As Integer
    Private Delegate Function _DlgSpiGetPicture(<MarshalAs(UnmanagedType.LPStr)> buf As String, len As Integer, flag As UInt32, ByRef pHBInfo As IntPtr, ByRef pHBm As IntPtr, lpPrgressCallback As IntPtr, lData As Integer) As Integer
End Class
