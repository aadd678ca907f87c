' Records drawing into an in-memory Windows enhanced metafile through a world coordinate system
' that the caller chooses, and can mirror the same drawing as PostScript into an EPS file.
' StartDraw, AppendDraw or ResumeDraw opens the recording DC hdcEmf, sets the mapping used by CX,
' CY and CYY, and reselects the pen, brush and font from the property values; EndDraw restores
' stock objects and closes the recording into hEmf. While EPS output is open, shapes drawn between
' BeginPath and EndPath are also built on hdcPath, so the path methods can read them back with
' GetPath. The finished hEmf is painted, played, copied, saved or rendered into bitmaps.
Imports System.Runtime.InteropServices

<System.ComponentModel.DefaultEvent("Click"), _
System.Drawing.ToolboxBitmap(GetType(EmfBoxControl.EmfBox), "EmfBoxToolBox.bmp"), _
System.ComponentModel.Description("Windows拡張メタファイルを作成するコントロールです。")> _
Partial Public Class EmfBox

#Region "Win32API用定数"
    ''' <summary>
    ''' The values are GDI text-alignment flags added together. The horizontal part (0 left, 2
    ''' right, 6 centre) stays below 8, and the vertical part is 0 top, 8 bottom or 24 baseline.
    ''' DrawText splits a value with Mod 8 and \ 8, and UpdateTextAlign adds 1 to request the
    ''' current-position mode. Example: RightBottom is 10, so Mod 8 gives 2 and \ 8 gives 1.
    ''' </summary>
    Public Enum TextAlignConstants
        LeftTop = (0 + 0)
        RightTop = (0 + 2)
        CenterTop = (0 + 6)
        LeftBottom = (8 + 0)
        RightBottom = (8 + 2)
        CenterBottom = (8 + 6)
        LeftBaseline = (24 + 0)
        RightBaseline = (24 + 2)
        CenterBaseline = (24 + 6)
    End Enum

    Public Enum PaperConstants
        Portrait = 1
        Landscape = 2
    End Enum

    ''' <summary>
    ''' UpdateDrawMode passes these values unchanged to SetROP2, so they must stay equal to the GDI
    ''' binary raster-operation codes 1 to 16.
    ''' </summary>
    Public Enum DrawModeConstants
        Blackness = 1
        NotMergePen = 2
        MaskNotPen = 3
        NotCopyPen = 4
        MaskPenNot = 5
        Invert = 6
        XorPen = 7
        NotMaskPen = 8
        MaskPen = 9
        NotXorPen = 10
        Nop = 11
        MergeNotPen = 12
        CopyPen = 13
        MergePenNot = 14
        MergePen = 15
        Whiteness = 16
    End Enum

    ''' <summary>
    ''' Passed unchanged as the pen style to CreatePen, and added into the ExtCreatePen style, in
    ''' UpdatePen. EPSUpdatePen maps each value to a setdash pattern, and Invisible suppresses the
    ''' EPS stroke.
    ''' </summary>
    Public Enum DrawStyleConstants
        Solid = 0
        Dash = 1
        Dot = 2
        DashDot = 3
        DashDotDot = 4
        Invisible = 5
    End Enum

    ''' <summary>
    ''' Solid and Transparent make UpdateBrush pick a solid brush or the hollow stock brush. For
    ''' values 2 to 7, 2 is subtracted and the result becomes CreateHatchBrush style 0 to 5. In EPS
    ''' output only Solid is filled, and the other styles leave the figure unfilled.
    ''' </summary>
    Public Enum FillStyleConstants
        Solid = 0
        Transparent = 1
        HorizontalLine = 2
        VerticalLine = 3
        UpwardDiagonal = 4
        DownwardDiagonal = 5
        Cross = 6
        DiagonalCross = 7
    End Enum

    ''' <summary>
    ''' UpdatePen multiplies these by &amp;H100 to form the end-cap bits of an ExtCreatePen style,
    ''' so they matter only while GeometricPen is True.
    ''' </summary>
    Public Enum EndCapConstants
        Round = 0
        Square = 1
        Flat = 2
    End Enum

    ''' <summary>
    ''' UpdatePen multiplies these by &amp;H1000 to form the join bits of an ExtCreatePen style;
    ''' like the end caps, they take effect only with GeometricPen.
    ''' </summary>
    Public Enum JoinConstants
        Round = 0
        Bevel = 1
        Miter = 2
    End Enum

    ''' <summary>
    ''' The Bitmap overload of DrawPicture passes these to SetStretchBltMode, and treats 0, its
    ''' default, as leaving the current mode alone.
    ''' </summary>
    Public Enum StretchBltConstants
        BlackOnWhite = 1
        WhiteOnBlack = 2
        ColorOnColor = 3
        Halftone = 4
    End Enum

    ''' <summary>
    ''' GDI ternary raster-operation codes, handed unchanged to StretchBlt as its last argument in
    ''' DrawPicture.
    ''' </summary>
    Public Enum RasterOpConstants
        DstInvert = &H550009
        MergeCopy = &HC000CA
        MergePaint = &HBB0226
        NotSrcCopy = &H330008
        NotSrcErase = &H1100A6
        PatCopy = &HF00021
        PatInvert = &H5A0049
        PatPaint = &HFB0A09
        SrcAnd = &H8800C6
        SrcCopy = &HCC0020
        SrcErase = &H440328
        SrcInvert = &H660046
        SrcPaint = &HEE0086
    End Enum

    ''' <summary>
    ''' SelectClipPath handles RegionReset itself by removing the clip region, and passes the other
    ''' values to the GDI SelectClipPath as combine modes. In EPS output only RegionAnd and
    ''' RegionCopy produce a clip.
    ''' </summary>
    Public Enum RegionConstants
        RegionReset = 0
        RegionAnd = 1
        RegionOr = 2
        RegionXor = 3
        RegionDiff = 4
        RegionCopy = 5
    End Enum

    ''' <summary>
    ''' Shapes drawn by DrawMarker. Circle, Square, the triangles and Diamond are closed figures
    ''' filled with the current brush, while Cross and DiagonalCross are pairs of plain lines.
    ''' </summary>
    Public Enum MarkerConstants
        Circle = 0
        Square = 1
        TriangleUp = 2
        TriangleDown = 3
        Diamond = 4
        Cross = 5
        DiagonalCross = 6
    End Enum

#End Region

#Region "内部変数・定数"
    ''' <summary>
    ''' Caption for the message boxes shown by OpenEPS and RegCheck.
    ''' </summary>
    Private Const cMsgTitle As String = "拡張メタファイルボックスコントロール"
    '設定値
    Private pTextAlign As TextAlignConstants = TextAlignConstants.LeftTop
    ''' <summary>
    ''' Upper-cased licence string checked by IsPasswordOK. New loads it from the saved settings
    ''' with an empty-string default, which keeps it from being Nothing when IsPasswordOK reads its
    ''' Length.
    ''' </summary>
    Private pPassword As String
    Private pPolyFillWinding As Boolean = False
    Private pGeometricPen As Boolean = False
    Private pEndCap As EndCapConstants = EndCapConstants.Round
    Private pJoin As JoinConstants = JoinConstants.Round
    Private pMiterLimit As Single = 10
    ''' <summary>
    ''' When True, DrawPolyline, DrawPolylineTo, DrawPolyBezier, DrawPolyBezierTo and DrawPolygon
    ''' call ClearData after drawing, so the next figure starts from an empty point list.
    ''' </summary>
    Private pDataClear As Boolean = False
    Private pTextUseCP As Boolean = False
    Private pFontRotation As Single = 0
    Private pBackFill As Boolean = False
    Private pForeColor As Color = Color.Black
    Private pFillColor As Color = Color.Black
    ''' <summary>
    ''' An empty Color here makes UpdateBackColor use the control's BackColor as the GDI background
    ''' colour.
    ''' </summary>
    Private pFillBackColor As Color = Nothing
    Private pDrawStyle As DrawStyleConstants = DrawStyleConstants.Solid
    Private pDrawMode As DrawModeConstants = DrawModeConstants.CopyPen
    Private pFillStyle As FillStyleConstants = FillStyleConstants.Transparent
    ''' <summary>
    ''' Pen width in metafile pixels; EPSUpdatePen divides it by kpoint2pixelx before writing
    ''' setlinewidth.
    ''' </summary>
    Private pDrawWidth As Integer = 1
    Private pFontTransparent As Boolean = True
    Private pGraphics As Graphics           'GDI+のGraphicsオブジェクト
    Private pFSBitmap As Bitmap = Nothing   '塗りつぶしのビットマップ
    Private DoNotUpdateFont As Boolean      '一時的にUpdateFontによるフォントの更新を行いたくないとき用
    Private pBorderExStyle As BorderExStyleConstants = BorderExStyleConstants.None   '境界線スタイル

    'pBorderColor:pBorderExStyleがColoredのときに使われる境界線の色
    Private pBorderColor As Color = SystemColors.ControlDarkDark
    ''' <summary>
    ''' The border chosen through the BorderStyle property; it is copied to MyBase.BorderStyle only
    ''' while BorderExStyle is None.
    ''' </summary>
    Private pBorderStyle As System.Windows.Forms.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
    ''' <summary>
    ''' Once this is True it stays True, and RegCheck then returns at once.
    ''' </summary>
    Private pInternalLocation As Boolean    'プログラム内からのPasswordプロパティの設定であることを示す

    'メタファイルが乱れるのを防止するための退避用ハンドル
    Private hPenOrg As Integer
    ''' <summary>
    ''' hPenOrg, hBrushOrg and hFontOrg hold the pen, brush and font that this control created and
    ''' last selected into hdcEmf. Each Update method selects the new object first and only then
    ''' deletes the previous one, and each Restore method selects a stock object before deleting. A
    ''' zero value also tells EPSUpdatePen and EPSUpdateFont to forget what they last wrote.
    ''' </summary>
    Private hBrushOrg As Integer
    Private hFontOrg As Integer

    'EPS出力情報
    Private fidEPS As Integer               'EPS出力ファイル
    ''' <summary>
    ''' fidEPS is a FreeFile number, and it is 0 while no EPS file is open; the drawing methods test
    ''' it as a Boolean. bEpsPathOpen is True after a newpath whose segments still wait for a
    ''' stroke. Figure routines and pen changes write that stroke first, and EndDraw strokes
    ''' whatever is left.
    ''' </summary>
    Private bEpsPathOpen As Boolean         'EPSのPathは開かれているか
    Private bEpsDrawText As Boolean         'EPSに文字列を描画したか（フォント情報の変更に必要）
    ''' <summary>
    ''' While this is True, drawing methods add their shape to hdcPath instead of writing
    ''' PostScript, and the path methods later turn that GDI path into EPS text. Only BeginPath sets
    ''' it, and only while an EPS file is open.
    ''' </summary>
    Private bPathOpen As Boolean            'PathはBeginPathメソッドにより開かれているか
    ''' <summary>
    ''' StartDraw, AppendDraw or ResumeDraw gets this HDC from pGraphics on picPath, and EndDraw
    ''' releases it. TextWidth, TextHeight and UpdateTextAlign also use it, so they need an active
    ''' drawing.
    ''' </summary>
    Private hdcPath As Integer              'パス情報取得用のhdc
    Private pEPSFileName As String = String.Empty   'EPSファイル名
#End Region

#Region "拡張メタファイルの作成"

    '-メタファイル作成-
    <Runtime.InteropServices.DllImport("gdi32", CharSet:=CharSet.Ansi, SetLastError:=True, _
            ExactSpelling:=True)> _
    Private Shared Function CreateEnhMetaFileA(ByVal hdcRef As Integer, ByVal lpDummy As Integer, _
            ByRef lpRect As Integer, ByVal lpDescription As String) As Integer
    End Function
    ''' <summary>
    ''' These declarations pass handles and HDCs as 32-bit Integer. Where GDI expects a RECT, a
    ''' POINT array or a LOGFONT, the code passes the first element of an Integer array ByRef, so
    ''' the array's consecutive elements make up the structure. For example, rcEmf(0) to rcEmf(3)
    ''' are left, top, right and bottom.
    ''' </summary>
    <Runtime.InteropServices.DllImport("gdi32", CharSet:=CharSet.Ansi, SetLastError:=True, _
            ExactSpelling:=True)> _
    Private Shared Function CloseEnhMetaFile(ByVal hdc As Integer) As Integer
    End Function
    <Runtime.InteropServices.DllImport("gdi32", CharSet:=CharSet.Ansi, SetLastError:=True, _
            ExactSpelling:=True)> _
    Private Shared Function DeleteEnhMetaFile(ByVal hEmf As Integer) As Integer
    End Function
    <Runtime.InteropServices.DllImport("gdi32", CharSet:=CharSet.Ansi, SetLastError:=True, _
            ExactSpelling:=True)> _
    Private Shared Function PlayEnhMetaFile(ByVal hdc As Integer, ByVal hEmf As Integer, _
            ByRef lpRect As Integer) As Integer
    End Function
    ''' <summary>
    ''' Writes a copy of the metafile to the named file and returns a handle to that copy. SaveEmf
    ''' deletes the handle at once and leaves hEmf untouched.
    ''' </summary>
    <Runtime.InteropServices.DllImport("gdi32", EntryPoint:="CopyEnhMetaFileA", _
            CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True)> _
    Private Shared Function CopyEnhMetaFileString(ByVal hEmfSrc As Integer, _
            <System.Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.VBByRefStr)> _
            ByRef lpszFileName As String) As Integer
    End Function
    ''' <summary>
    ''' Same entry point with a null file name, which makes an in-memory copy. The clipboard,
    ''' EmfPicture and LoadEmf use it so that hEmf keeps a handle of its own.
    ''' </summary>
    <Runtime.InteropServices.DllImport("gdi32", EntryPoint:="CopyEnhMetaFileA", _
            CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True)> _
    Private Shared Function CopyEnhMetaFileA(ByVal hEmfSrc As Integer, ByVal lpszDummy As Integer) As Integer
    End Function
    ''' <summary>
    ''' ResumeDraw replays the old metafile through this, with MyMetaFileProc as the callback for
    ''' each record.
    ''' </summary>
    <Runtime.InteropServices.DllImport("gdi32", CharSet:=CharSet.Ansi, SetLastError:=True, _
            ExactSpelling:=True)> _
    Private Shared Function EnumEnhMetaFile(ByVal hdc As Integer, ByVal hEmf As Integer, _
            ByVal lpEnhMetaFunc As EnhMetaFileProc, ByVal lpData As Integer, _
            ByRef lpRect As Integer) As Integer
    End Function
    <Runtime.InteropServices.DllImport("gdi32", CharSet:=CharSet.Ansi, SetLastError:=True, _
            ExactSpelling:=True)> _
    Private Shared Function GetMetaFileBitsEx(ByVal hMF As Integer, ByVal nSize As Integer, _
            ByRef lpvData As Integer) As Integer
    End Function
    <Runtime.InteropServices.DllImport("gdi32", CharSet:=CharSet.Ansi, SetLastError:=True, _
            ExactSpelling:=True)> _
    Private Shared Function SetWinMetaFileBits(ByVal cbBuffer As Integer, _
            ByRef lpbBuffer As Byte, ByVal hdcRef As Integer, ByRef lpmfp As Integer) As Integer
    End Function

    '-座標など-
    <Runtime.InteropServices.DllImport("user32", CharSet:=CharSet.Ansi, SetLastError:=True, _
            ExactSpelling:=True)> _
    Private Shared Function GetClientRect(ByVal hWnd As Integer, ByRef lpRect As Integer) As Integer
    End Function
    <Runtime.InteropServices.DllImport("gdi32", CharSet:=CharSet.Ansi, SetLastError:=True, _
            ExactSpelling:=True)> _
    Private Shared Function GetCurrentObject(ByVal hdc As Integer, ByVal uObjectType As Integer) As Integer
    End Function
    <Runtime.InteropServices.DllImport("gdi32", CharSet:=CharSet.Ansi, SetLastError:=True, _
            ExactSpelling:=True)> _
    Private Shared Function SelectObject(ByVal hdc As Integer, ByVal hObject As Integer) As Integer
    End Function
    <Runtime.InteropServices.DllImport("gdi32", CharSet:=CharSet.Ansi, SetLastError:=True, _
            ExactSpelling:=True)> _
    Private Shared Function DeleteObject(ByVal hObject As Integer) As Integer
    End Function
    ''' <summary>
    ''' StartDraw and AppendDraw read indexes 4, 6, 8, 10, 88 and 90: the screen's width and height
    ''' in millimetres, its resolution in pixels, and its logical pixels per inch.
    ''' </summary>
    <Runtime.InteropServices.DllImport("gdi32", CharSet:=CharSet.Ansi, SetLastError:=True, _
            ExactSpelling:=True)> _
    Private Shared Function GetDeviceCaps(ByVal hdc As Integer, ByVal nIndex As Integer) As Integer
    End Function
    <Runtime.InteropServices.DllImport("gdi32", CharSet:=CharSet.Ansi, SetLastError:=True, _
            ExactSpelling:=True)> _
    Private Shared Function CreateCompatibleDC(ByVal hdc As Integer) As Integer
    End Function
    ''' <summary>
    ''' The Bitmap overload of DrawPicture uses this to get a substitute bitmap when the first one
    ''' cannot be selected into the memory DC.
    ''' </summary>
    <Runtime.InteropServices.DllImport("user32", CharSet:=CharSet.Ansi, SetLastError:=True, _
            ExactSpelling:=True)> _
    Private Shared Function CopyImage(ByVal handle As Integer, ByVal nType As Integer, _
            ByVal nWidth As Integer, ByVal nHeight As Integer, ByVal nFlag As Integer) As Integer
    End Function
    <Runtime.InteropServices.DllImport("gdi32", CharSet:=CharSet.Ansi, SetLastError:=True, _
            ExactSpelling:=True)> _
    Private Shared Function DeleteDC(ByVal hdc As Integer) As Integer
    End Function

    '-フォント-
    <Runtime.InteropServices.DllImport("gdi32", CharSet:=CharSet.Ansi, SetLastError:=True, _
            ExactSpelling:=True)> _
    Private Shared Function CreateFontIndirectA(ByRef lf As Integer) As Integer
    End Function

    '-ブラシ-
    <Runtime.InteropServices.DllImport("user32", CharSet:=CharSet.Ansi, SetLastError:=True, _
            ExactSpelling:=True)> _
    Private Shared Function GetSysColor(ByVal nIndex As Integer) As Integer
    End Function
    <Runtime.InteropServices.DllImport("gdi32", CharSet:=CharSet.Ansi, SetLastError:=True, _
            ExactSpelling:=True)> _
    Private Shared Function CreateSolidBrush(ByVal Color As Integer) As Integer
    End Function
    <Runtime.InteropServices.DllImport("gdi32", CharSet:=CharSet.Ansi, SetLastError:=True, _
            ExactSpelling:=True)> _
    Private Shared Function CreateHatchBrush(ByVal nStyle As Integer, ByVal Color As Integer) As Integer
    End Function

    '-クリップボード-
    <Runtime.InteropServices.DllImport("user32", CharSet:=CharSet.Ansi, SetLastError:=True, _
            ExactSpelling:=True)> _
    Private Shared Function OpenClipboard(ByVal hWnd As Integer) As Integer
    End Function
    <Runtime.InteropServices.DllImport("user32", CharSet:=CharSet.Ansi, SetLastError:=True, _
            ExactSpelling:=True)> _
    Private Shared Function CloseClipboard() As Integer
    End Function
    <Runtime.InteropServices.DllImport("user32", CharSet:=CharSet.Ansi, SetLastError:=True, _
            ExactSpelling:=True)> _
    Private Shared Function SetClipboardData(ByVal wFormat As Integer, ByVal hMem As Integer) As Integer
    End Function
    <Runtime.InteropServices.DllImport("user32", CharSet:=CharSet.Ansi, SetLastError:=True, _
            ExactSpelling:=True)> _
    Private Shared Function EmptyClipboard() As Integer
    End Function

    '-図形出力-
    <Runtime.InteropServices.DllImport("gdi32", CharSet:=CharSet.Ansi, SetLastError:=True, _
            ExactSpelling:=True)> _
    Private Shared Function MoveToEx(ByVal hdc As Integer, ByVal X As Integer, _
            ByVal Y As Integer, ByVal lpPoint As Integer) As Integer
    End Function
    <Runtime.InteropServices.DllImport("gdi32", CharSet:=CharSet.Ansi, SetLastError:=True, _
            ExactSpelling:=True)> _
    Private Shared Function LineTo(ByVal hdc As Integer, ByVal X As Integer, ByVal Y As Integer) As Integer
    End Function
    <Runtime.InteropServices.DllImport("gdi32", CharSet:=CharSet.Ansi, SetLastError:=True, _
            ExactSpelling:=True)> _
    Private Shared Function Rectangle(ByVal hdc As Integer, ByVal X1 As Integer, ByVal Y1 As Integer, _
            ByVal X2 As Integer, ByVal Y2 As Integer) As Integer
    End Function
    <Runtime.InteropServices.DllImport("gdi32", CharSet:=CharSet.Ansi, SetLastError:=True, _
            ExactSpelling:=True)> _
    Private Shared Function RoundRect(ByVal hdc As Integer, ByVal X1 As Integer, ByVal Y1 As Integer, _
            ByVal X2 As Integer, ByVal Y2 As Integer, ByVal X3 As Integer, ByVal Y3 As Integer) As Integer
    End Function
    <Runtime.InteropServices.DllImport("gdi32", CharSet:=CharSet.Ansi, SetLastError:=True, _
            ExactSpelling:=True)> _
    Private Shared Function Polyline(ByVal hdc As Integer, ByRef lpPoint As Integer, _
            ByVal nCount As Integer) As Integer
    End Function
    <Runtime.InteropServices.DllImport("gdi32", CharSet:=CharSet.Ansi, SetLastError:=True, _
            ExactSpelling:=True)> _
    Private Shared Function PolylineTo(ByVal hdc As Integer, ByRef lpPoint As Integer, _
            ByVal nCount As Integer) As Integer
    End Function
    <Runtime.InteropServices.DllImport("gdi32", CharSet:=CharSet.Ansi, SetLastError:=True, _
            ExactSpelling:=True)> _
    Private Shared Function Polygon(ByVal hdc As Integer, ByRef lpPoint As Integer, _
            ByVal nCount As Integer) As Integer
    End Function
    <Runtime.InteropServices.DllImport("gdi32", CharSet:=CharSet.Ansi, SetLastError:=True, _
            ExactSpelling:=True)> _
    Private Shared Function Ellipse(ByVal hdc As Integer, ByVal X1 As Integer, ByVal Y1 As Integer, _
            ByVal X2 As Integer, ByVal Y2 As Integer) As Integer
    End Function
    <Runtime.InteropServices.DllImport("gdi32", CharSet:=CharSet.Ansi, SetLastError:=True, _
            ExactSpelling:=True)> _
    Private Shared Function TextOutA(ByVal hdc As Integer, ByVal X As Integer, ByVal Y As Integer, _
            ByVal lpString As String, ByVal nCount As Integer) As Integer
    End Function
    ''' <summary>
    ''' DrawText, TextWidth and TextHeight pass this count to the A-suffixed text functions, which
    ''' take a length in ANSI bytes. For double-byte text that length differs from the character
    ''' count.
    ''' </summary>
    <Runtime.InteropServices.DllImport("kernel32", CharSet:=CharSet.Ansi, SetLastError:=True, _
            ExactSpelling:=True)> _
    Private Shared Function lstrlenA(ByVal pString As String) As Integer
    End Function
    ''' <summary>
    ''' BeginGroup and EndGroup write their group markers into the metafile through this, as comment
    ''' records.
    ''' </summary>
    <Runtime.InteropServices.DllImport("gdi32", CharSet:=CharSet.Ansi, SetLastError:=True, _
            ExactSpelling:=True)> _
    Private Shared Function GdiComment(ByVal hdc As Integer, ByVal cbSize As Integer, _
            ByRef lpData As Integer) As Integer
    End Function
    <Runtime.InteropServices.DllImport("gdi32", CharSet:=CharSet.Ansi, SetLastError:=True, _
            ExactSpelling:=True)> _
    Private Shared Function SetTextColor(ByVal hdc As Integer, ByVal crColor As Integer) As Integer
    End Function
    <Runtime.InteropServices.DllImport("gdi32", CharSet:=CharSet.Ansi, SetLastError:=True, _
            ExactSpelling:=True)> _
    Private Shared Function SetBkColor(ByVal hdc As Integer, ByVal crColor As Integer) As Integer
    End Function
    <Runtime.InteropServices.DllImport("gdi32", CharSet:=CharSet.Ansi, SetLastError:=True, _
            ExactSpelling:=True)> _
    Private Shared Function SetBkMode(ByVal hdc As Integer, ByVal nBkMode As Integer) As Integer
    End Function
    <Runtime.InteropServices.DllImport("gdi32", CharSet:=CharSet.Ansi, SetLastError:=True, _
            ExactSpelling:=True)> _
    Private Shared Function SetROP2(ByVal hdc As Integer, ByVal nDrawMode As Integer) As Integer
    End Function
    <Runtime.InteropServices.DllImport("gdi32", CharSet:=CharSet.Ansi, SetLastError:=True, _
            ExactSpelling:=True)> _
    Private Shared Function SetPixel(ByVal hdc As Integer, ByVal X As Integer, _
            ByVal Y As Integer, ByVal crColor As Integer) As Integer
    End Function
    <Runtime.InteropServices.DllImport("gdi32", CharSet:=CharSet.Ansi, SetLastError:=True, _
            ExactSpelling:=True)> _
    Private Shared Function SetTextAlign(ByVal hdc As Integer, ByVal wFlags As Integer) As Integer
    End Function
    <Runtime.InteropServices.DllImport("gdi32", CharSet:=CharSet.Ansi, SetLastError:=True, _
            ExactSpelling:=True)> _
    Private Shared Function Arc(ByVal hdc As Integer, ByVal X1 As Integer, ByVal Y1 As Integer, _
            ByVal X2 As Integer, ByVal Y2 As Integer, ByVal X3 As Integer, ByVal Y3 As Integer, _
            ByVal X4 As Integer, ByVal Y4 As Integer) As Integer
    End Function
    <Runtime.InteropServices.DllImport("gdi32", CharSet:=CharSet.Ansi, SetLastError:=True, _
            ExactSpelling:=True)> _
    Private Shared Function ArcTo(ByVal hdc As Integer, ByVal X1 As Integer, ByVal Y1 As Integer, _
            ByVal X2 As Integer, ByVal Y2 As Integer, ByVal X3 As Integer, ByVal Y3 As Integer, _
            ByVal X4 As Integer, ByVal Y4 As Integer) As Integer
    End Function
    <Runtime.InteropServices.DllImport("gdi32", CharSet:=CharSet.Ansi, SetLastError:=True, _
            ExactSpelling:=True)> _
    Private Shared Function Chord(ByVal hdc As Integer, ByVal X1 As Integer, ByVal Y1 As Integer, _
            ByVal X2 As Integer, ByVal Y2 As Integer, ByVal X3 As Integer, ByVal Y3 As Integer, _
            ByVal X4 As Integer, ByVal Y4 As Integer) As Integer
    End Function
    <Runtime.InteropServices.DllImport("gdi32", CharSet:=CharSet.Ansi, SetLastError:=True, _
            ExactSpelling:=True)> _
    Private Shared Function Pie(ByVal hdc As Integer, ByVal X1 As Integer, ByVal Y1 As Integer, _
            ByVal X2 As Integer, ByVal Y2 As Integer, ByVal X3 As Integer, ByVal Y3 As Integer, _
            ByVal X4 As Integer, ByVal Y4 As Integer) As Integer
    End Function
    <Runtime.InteropServices.DllImport("gdi32", CharSet:=CharSet.Ansi, SetLastError:=True, _
            ExactSpelling:=True)> _
    Private Shared Function PolyBezier(ByVal hdc As Integer, ByRef lppt As Integer, ByVal nCount As Integer) As Integer
    End Function
    <Runtime.InteropServices.DllImport("gdi32", CharSet:=CharSet.Ansi, SetLastError:=True, _
            ExactSpelling:=True)> _
    Private Shared Function PolyBezierTo(ByVal hdc As Integer, ByRef lppt As Integer, ByVal nCount As Integer) As Integer
    End Function
    <Runtime.InteropServices.DllImport("gdi32", CharSet:=CharSet.Ansi, SetLastError:=True, _
            ExactSpelling:=True)> _
    Private Shared Function SetPolyFillMode(ByVal hdc As Integer, ByVal nPolyFillMode As Integer) As Integer
    End Function
    <Runtime.InteropServices.DllImport("gdi32", CharSet:=CharSet.Ansi, SetLastError:=True, _
            ExactSpelling:=True)> _
    Private Shared Function SelectClipRgn(ByVal hdc As Integer, ByVal hRgn As Integer) As Integer
    End Function
    <Runtime.InteropServices.DllImport("gdi32", CharSet:=CharSet.Ansi, SetLastError:=True, _
            ExactSpelling:=True)> _
    Private Shared Function CreatePatternBrush(ByVal hBitmap As Integer) As Integer
    End Function
    <Runtime.InteropServices.DllImport("gdi32", CharSet:=CharSet.Ansi, SetLastError:=True, _
            ExactSpelling:=True)> _
    Private Shared Function ExtFloodFill(ByVal hdc As Integer, ByVal X As Integer, _
            ByVal Y As Integer, ByVal crColor As Integer, ByVal wFillType As Integer) As Integer
    End Function
    <Runtime.InteropServices.DllImport("gdi32", CharSet:=CharSet.Ansi, SetLastError:=True, _
            ExactSpelling:=True)> _
    Private Shared Function StretchBlt(ByVal hdc As Integer, ByVal X As Integer, ByVal Y As Integer, _
            ByVal nWidth As Integer, ByVal nHeight As Integer, ByVal hSrcDC As Integer, _
            ByVal SrcX As Integer, ByVal SrcY As Integer, ByVal nSrcWidth As Integer, _
            ByVal nSrcHeight As Integer, ByVal nRop As Integer) As Integer
    End Function
    <Runtime.InteropServices.DllImport("gdi32", CharSet:=CharSet.Ansi, SetLastError:=True, _
            ExactSpelling:=True)> _
    Private Shared Function SetStretchBltMode(ByVal hdc As Integer, ByVal nMode As Integer) As Integer
    End Function
    <Runtime.InteropServices.DllImport("user32", CharSet:=CharSet.Ansi, SetLastError:=True, _
            ExactSpelling:=True)> _
    Private Shared Function FillRect(ByVal hdc As Integer, ByRef lpRect As Integer, ByVal hBrush As Integer) As Integer
    End Function
    <Runtime.InteropServices.DllImport("gdi32", CharSet:=CharSet.Ansi, SetLastError:=True, _
            ExactSpelling:=True)> _
    Private Shared Function GetObjectA(ByVal hDC As Integer, ByVal nObject As Integer, _
            ByRef ObjData As Integer) As Integer
    End Function
    ''' <summary>
    ''' This second overload fills a tagBITMAP; DrawPicture uses it to learn the pixel size of the
    ''' source bitmap.
    ''' </summary>
    <Runtime.InteropServices.DllImport("gdi32", CharSet:=CharSet.Ansi, SetLastError:=True, _
            ExactSpelling:=True)> _
    Private Shared Function GetObjectA(ByVal hDC As Integer, ByVal nObject As Integer, _
            ByRef ObjData As tagBITMAP) As Integer
    End Function
    <Runtime.InteropServices.DllImport("gdi32", CharSet:=CharSet.Ansi, SetLastError:=True, _
            ExactSpelling:=True)> _
    Private Shared Function GetStockObject(ByVal nObject As Integer) As Integer
    End Function

    '-パス関数-
    <Runtime.InteropServices.DllImport("gdi32", EntryPoint:="BeginPath", CharSet:=CharSet.Ansi, _
            SetLastError:=True, ExactSpelling:=True)> _
    Private Shared Function mBeginPath(ByVal hdc As Integer) As Integer     'BeginPath
    End Function
    ''' <summary>
    ''' The path functions are declared with an m prefix so that the public BeginPath, EndPath,
    ''' StrokePath and the rest can keep the API names; EntryPoint maps each one back to its GDI
    ''' function.
    ''' </summary>
    <Runtime.InteropServices.DllImport("gdi32", EntryPoint:="EndPath", CharSet:=CharSet.Ansi, _
            SetLastError:=True, ExactSpelling:=True)> _
    Private Shared Function mEndPath(ByVal hdc As Integer) As Integer       'EndPath
    End Function
    <Runtime.InteropServices.DllImport("gdi32", EntryPoint:="StrokeAndFillPath", CharSet:=CharSet.Ansi, _
            SetLastError:=True, ExactSpelling:=True)> _
    Private Shared Function mStrokeAndFillPath(ByVal hdc As Integer) As Integer
    End Function
    <Runtime.InteropServices.DllImport("gdi32", EntryPoint:="StrokePath", CharSet:=CharSet.Ansi, _
            SetLastError:=True, ExactSpelling:=True)> _
    Private Shared Function mStrokePath(ByVal hdc As Integer) As Integer
    End Function
    <Runtime.InteropServices.DllImport("gdi32", EntryPoint:="FillPath", CharSet:=CharSet.Ansi, _
            SetLastError:=True, ExactSpelling:=True)> _
    Private Shared Function mFillPath(ByVal hdc As Integer) As Integer
    End Function
    <Runtime.InteropServices.DllImport("gdi32", EntryPoint:="CloseFigure", CharSet:=CharSet.Ansi, _
            SetLastError:=True, ExactSpelling:=True)> _
    Private Shared Function mCloseFigure(ByVal hdc As Integer) As Integer   'CloseFigure
    End Function
    <Runtime.InteropServices.DllImport("gdi32", EntryPoint:="FlattenPath", CharSet:=CharSet.Ansi, _
            SetLastError:=True, ExactSpelling:=True)> _
    Private Shared Function mFlattenPath(ByVal hdc As Integer) As Integer  'FlattenPath
    End Function
    <Runtime.InteropServices.DllImport("gdi32", EntryPoint:="SelectClipPath", CharSet:=CharSet.Ansi, _
            SetLastError:=True, ExactSpelling:=True)> _
    Private Shared Function mSelectClipPath(ByVal hdc As Integer, ByVal nMode As Integer) As Integer
    End Function
    ''' <summary>
    ''' EPSStrokePath calls this twice: first with a size of 0 to get the point count, then with
    ''' arrays of that size to receive the points and their types.
    ''' </summary>
    <Runtime.InteropServices.DllImport("gdi32", CharSet:=CharSet.Ansi, SetLastError:=True, _
            ExactSpelling:=True)> _
    Private Shared Function GetPath(ByVal hdc As Integer, ByRef lpData As Integer, _
            ByRef lpTypes As Byte, ByVal nSize As Integer) As Integer
    End Function

    '-文字関数-
    <Runtime.InteropServices.DllImport("gdi32", CharSet:=CharSet.Ansi, SetLastError:=True, _
            ExactSpelling:=True)> _
    Private Shared Function CreatePenIndirect(ByRef LogPen As Integer) As Integer
    End Function
    <Runtime.InteropServices.DllImport("gdi32", CharSet:=CharSet.Ansi, SetLastError:=True, _
            ExactSpelling:=True)> _
    Private Shared Function CreateBrushIndirect(ByRef LogBrush As Integer) As Integer
    End Function
    <Runtime.InteropServices.DllImport("gdi32", CharSet:=CharSet.Ansi, SetLastError:=True, _
            ExactSpelling:=True)> _
    Private Shared Function GetTextMetricsA(ByVal hdc As Integer, _
            ByRef lpMetrics As tagTEXTMETRIC) As Integer
    End Function
    <Runtime.InteropServices.DllImport("gdi32", CharSet:=CharSet.Ansi, SetLastError:=True, _
            ExactSpelling:=True)> _
    Private Shared Function GetTextExtentPoint32A(ByVal hdc As Integer, _
            ByVal lpStr As String, ByVal nChars As Integer, ByRef lpSize As Integer) As Integer
    End Function

    <Runtime.InteropServices.DllImport("gdi32", CharSet:=CharSet.Ansi, SetLastError:=True, _
            ExactSpelling:=True)> _
    Private Shared Function CreatePen(ByVal nPenStyle As Integer, _
            ByVal nWidth As Integer, ByVal nColor As Integer) As Integer
    End Function
    <Runtime.InteropServices.DllImport("gdi32", CharSet:=CharSet.Ansi, SetLastError:=True, _
            ExactSpelling:=True)> _
    Private Shared Function ExtCreatePen(ByVal dwPenStyle As Integer, _
            ByVal dwWidth As Integer, ByRef LogBrush As Integer, _
            ByVal dwStyleCount As Integer, ByVal lpStyle As Integer) As Integer
    End Function
    ''' <summary>
    ''' UpdatePen calls this only for geometric pens, and only when GeometricMiterLimit is not 10.
    ''' </summary>
    <Runtime.InteropServices.DllImport("gdi32", CharSet:=CharSet.Ansi, SetLastError:=True, _
            ExactSpelling:=True)> _
    Private Shared Function SetMiterLimit(ByVal hdc As Integer, ByVal eNewLimit As Single, _
            ByVal peOldLimit As Integer) As Integer
    End Function

    '----------------------------------------------------------------------
    '定数L/F
    ''' <summary>
    ''' ANSI layout with single-byte character fields, as GetTextMetricsA fills it.
    ''' </summary>
    Private Structure tagTEXTMETRIC
        Dim tmHeight As Integer
        Dim tmAscent As Integer
        Dim tmDescent As Integer
        Dim tmInternalLeading As Integer
        Dim tmExternalLeading As Integer
        Dim tmAveCharWidth As Integer
        Dim tmMaxCharWidth As Integer
        Dim tmWeight As Integer
        Dim tmOverhang As Integer
        Dim tmDigitizedAspectX As Integer
        Dim tmDigitizedAspectY As Integer
        Dim tmFirstChar As Byte
        Dim tmLastChar As Byte
        Dim tmDefaultChar As Byte
        Dim tmBreakChar As Byte
        Dim tmItalic As Byte
        Dim tmUnderlined As Byte
        Dim tmStruckOut As Byte
        Dim tmPitchAndFamily As Byte
        Dim tmCharSet As Byte
    End Structure

    '構造体定義
    ''' <summary>
    ''' Only bmWidth and bmHeight are read.
    ''' </summary>
    Private Structure tagBITMAP
        Dim bmType As Integer
        Dim bmWidth As Integer
        Dim bmHeight As Integer
        Dim bmWidthBytes As Integer
        Dim bmPlanes As Integer
        Dim bmBitsPixel As Integer
        Dim bmBits As Integer
    End Structure

    '----------------------------------------------------------------------

    Private hEmf As IntPtr                          '生成されたメタファイルのハンドル
    ''' <summary>
    ''' Recording DC; it is nonzero only between StartDraw, AppendDraw or ResumeDraw and EndDraw or
    ''' ClearDraw. Each drawing method and each Update method returns at once while it is zero, so
    ''' property changes made outside a recording are applied by the Update calls at the next start.
    ''' hEmf holds the finished metafile that the output methods need.
    ''' </summary>
    Private hdcEmf As Integer                       'メタファイルのHDC
    'コントロールの座標系
    Private zy As Single
    ''' <summary>
    ''' zx and zy are the world coordinates that land on metafile pixel (0, 0); CX and CY subtract
    ''' them before scaling.
    ''' </summary>
    Private zx As Single
    ''' <summary>
    ''' Holds Y2 from StartDraw, AppendDraw or ChangeScale; CYY measures from it.
    ''' </summary>
    Private zyy As Single
    ''' <summary>
    ''' zw and zh are X2 - X1 and Y2 - Y1 as given, reported by ScaleWidth, ScaleHeight and
    ''' ScaleBounds; they are negative for a reversed axis.
    ''' </summary>
    Private zw As Single
    Private zh As Single
    ''' <summary>
    ''' kx and ky are metafile pixels per world unit, with ScaleFactor included. Example: client
    ''' width 200, ScaleFactor 2 and X from 0 to 10 give kx = 400 / 10 = 40. A negative value flips
    ''' that axis.
    ''' </summary>
    Private kx As Single
    Private ky As Single
    Private ksc As Single                           'スケール
    Private kpoint2pixelx As Single                 'PointからPixelへの変換係数（スクリーンプリンタ依存）
    Private kpoint2pixely As Single                 'PointからPixelへの変換係数（スクリーンプリンタ依存）
    '生成されたメタファイルの座標及び描画用の座標
    Private rcEmf(3) As Integer
    ''' <summary>
    ''' Left, top, right and bottom of the default target used by the Play overloads that take no
    ''' rectangle; a left equal to the right counts as unset.
    ''' </summary>
    Private rcPlay(3) As Integer
    '折れ線、塗りつぶし多角形用の配列
    Private dx() As Single
    ''' <summary>
    ''' dx and dy hold point data in blocks of 100 elements. Only the first dn entries count, and
    ''' ClearData sets both arrays to Nothing.
    ''' </summary>
    Private dy() As Single
    Private dn As Integer
    'メタファイル作成用変数
    Private Declare Auto Function GetWindowDC Lib "user32" (ByVal hwnd As Integer) As Integer
    Private Declare Auto Function ReleaseDC Lib "user32" (ByVal hwnd As Integer, ByVal hdc As Integer) As Integer


#End Region


#Region "EPS出力使用イベント定義"
    'EPSファイル出力時にFontNameプロパティの設定したフォントがレーザープリンタに存在するか否か
    'を調べるためのイベント
    Public Event EPSFontChanged(ByVal FontName As String, ByRef EPSFontList As String)

    '実際にEPSファイルを出力する
    Private Sub OpenEPS()
        ' On failure the file number is reset to 0, so drawing continues with the metafile only
        ' and the EPS branches are skipped.
        On Error GoTo NoEpsFile
        fidEPS = FreeFile()
        FileOpen(fidEPS, pEPSFileName, OpenMode.Output)
        Exit Sub
NoEpsFile:
        MsgBox("EPSFile: " & pEPSFileName & vbCrLf & "は作成できません。", _
            MsgBoxStyle.Exclamation, cMsgTitle)
        fidEPS = 0
    End Sub
#End Region

#Region "公開メソッド"

    '描画領域の幅を設定する
    <System.ComponentModel.Description( _
        "メタファイルの描画領域の横幅を設定または取得します。" & _
        "作成されるメタファイルの横幅はClientWidth×(StartDrawメソッドのScaleFactorの値)になります。")> _
    Public Shadows Property ClientWidth() As Integer
        Get
            ' StartDraw and AppendDraw take the metafile size from ClientSize, so changing this
            ' changes the size of the next drawing.
            Return MyBase.ClientSize.Width
        End Get
        Set(ByVal value As Integer)
            Dim z As Size = MyBase.ClientSize
            z.Width = value
            MyBase.ClientSize = z
        End Set
    End Property

    '描画領域の高さを設定する
    <System.ComponentModel.Description( _
        "メタファイルの描画領域の高さを設定または取得します。" & _
        "作成されるメタファイルの高さはClientHeight×(StartDrawメソッドのScaleFactorの値)になります。")> _
    Public Shadows Property ClientHeight() As Integer
        Get
            Return MyBase.ClientSize.Height
        End Get
        Set(ByVal value As Integer)
            Dim z As Size = MyBase.ClientSize
            z.Height = value
            MyBase.ClientSize = z
        End Set
    End Property

    'メタファイル座標の設定、拡張メタファイルの作成
    Public Sub StartDraw( _
            ByVal X1 As Single, ByVal Y1 As Single, _
            ByVal X2 As Single, ByVal Y2 As Single, _
            Optional ByVal ScaleFactor As Single = 1)
        ' Begins a new drawing. Equal X or Y bounds would make kx or ky divide by zero, and a
        ' scale of 0 or less would give an empty frame, so both are refused with a message before
        ' anything changes. The steps after that run in this order: close and delete the previous
        ' drawing, compute the mapping, convert the frame to .01 mm, create the metafile and path
        ' DC, open and head the EPS file, fill the background, then select objects into the fresh
        ' DC.
        If X1 = X2 Or Y1 = Y2 Then
            MsgBox("StartDrawメソッドのX1とX2またはY1とY2が同じです。", MsgBoxStyle.Exclamation, Nothing)
            Exit Sub
        End If
        If ScaleFactor <= 0 Then
            MsgBox("StartDrawメソッドのScaleFactorに0以下の値は設定できません。", MsgBoxStyle.Exclamation, Nothing)
            Exit Sub
        End If

        'すでに描画されているものを消去する
        If hdcEmf <> 0 Then
            ' Any open recording is closed and then deleted together with any finished metafile,
            ' so StartDraw always begins empty; its EPS file is closed too.
            hEmf = CloseEnhMetaFile(hdcEmf)
            hdcEmf = 0
            If fidEPS <> 0 Then FileClose(fidEPS) : fidEPS = 0
        End If
        ' A finished metafile from an earlier EndDraw, or the one just closed above, is discarded
        ' here.
        If hEmf <> 0 Then
            DeleteEnhMetaFile(hEmf)
            hEmf = 0
        End If

        'スケーリング値(pixel単位)
        With Me.ClientSize
            ' ksc is kept for ResumeDraw, ChangeScale, the Pixels functions, and the EPS font and
            ' text sizes.
            ksc = ScaleFactor
            rcEmf(2) = .Width * ksc
            rcEmf(3) = .Height * ksc

            'スケーリング数値
            zx = X1
            ' Example: ClientSize 200 × 100, ScaleFactor 2 and StartDraw(0, 10, 10, 0) give
            ' rcEmf(2) = 400, rcEmf(3) = 200, kx = 400 / 10 = 40 and ky = 200 / (0 - 10) = -20.
            ' World Y then grows upward on screen: CY(10) = 0 and CY(0) = 200.
            kx = rcEmf(2) / (X2 - X1)
            zy = Y1
            ' zyy keeps Y2 so that CYY can measure from the opposite edge for the y-up EPS page.
            zyy = Y2
            ky = rcEmf(3) / (Y2 - Y1)
            zw = X2 - X1
            zh = Y2 - Y1
        End With

        'ピクセル単位からメタファイルのメートル単位への変換
        Dim p As Graphics = Me.CreateGraphics
        Dim hdc As Integer = p.GetHdc
        kpoint2pixelx = GetDeviceCaps(hdc, 88) / 72 'PointからPixelへの変換
        kpoint2pixely = GetDeviceCaps(hdc, 90) / 72 'PointからPixelへの変換
        ' Converts the frame from pixels to .01 mm using the screen's millimetres per pixel.
        ' Example: 400 pixels on a screen 320 mm and 1280 pixels wide become 400 × 320 × 100 /
        ' 1280 = 10000.
        rcEmf(2) *= GetDeviceCaps(hdc, 4) * 100 / GetDeviceCaps(hdc, 8)
        rcEmf(3) *= GetDeviceCaps(hdc, 6) * 100 / GetDeviceCaps(hdc, 10)
        p.ReleaseHdc()
        ' Reference DC 0 and no file name give an in-memory metafile measured against the screen;
        ' the frame is rcEmf read as a RECT.
        hdcEmf = CreateEnhMetaFileA(0, 0, rcEmf(0), "EmfBox Control (C) 2001-2009 Example Author")
        ' A path DC left from an earlier start is released first so that its Graphics can be
        ' disposed; EndDraw zeroes hdcPath so this does not run twice.
        If hdcPath <> 0 Then pGraphics.ReleaseHdc() : pGraphics.Dispose()
        pGraphics = picPath.CreateGraphics
        hdcPath = pGraphics.GetHdc
        'EPSファイル出力情報（始動など）
        If pEPSFileName.Length > 0 Then
            OpenEPS()
        End If

        If fidEPS <> 0 Then
            PrintLine(fidEPS, "%!PS-Adobe-3.0 EPSF-3.0")
            PrintLine(fidEPS, "%%BoundingBox: " & _
                CX(X1) & " " & CY(Y1) & " " & CX(X2) & " " & CY(Y2))
            PrintLine(fidEPS, "%%Creator: Enhanced Metafile Box Control")
            ' DrawText uses emfboxshowright and emfboxshowcenter. Each moves back from the current
            ' point by the full or half string width and then shows the string, which gives right
            ' and centred alignment.
            PrintLine(fidEPS, "/emfboxshowright {dup stringwidth neg exch neg exch rmoveto show} bind def")
            PrintLine(fidEPS, "/emfboxshowcenter {dup stringwidth neg exch neg 2 div exch rmoveto show} bind def")
        End If

        '背景の塗りつぶし
        Dim brushBack As Integer
        Dim cColor As Integer
        Dim rc(3) As Integer
        ' The background uses the control's BackColor, not FillBackColor, and covers the world
        ' rectangle X1..X2, Y1..Y2. BackFill is read only here.
        If pBackFill Then
            cColor = CRGB(MyBase.BackColor)
            brushBack = CreateSolidBrush(cColor)
            rc(0) = CX(X1)
            rc(1) = CY(Y1)
            rc(2) = CX(X2)
            rc(3) = CY(Y2)
            FillRect(hdcEmf, rc(0), brushBack)
            DeleteObject(brushBack)

            If fidEPS <> 0 Then
                ' gsave and grestore keep this fill colour from replacing the pen colour that
                ' EPSUpdatePen last wrote.
                PrintLine(fidEPS, "gsave")
                EPSSetColor(cColor)

                PrintLine(fidEPS, "newpath")
                PrintLine(fidEPS, CX(X1) & " " & CYY(Y1) & " moveto")
                PrintLine(fidEPS, CX(X2) & " " & CYY(Y1) & " lineto")
                PrintLine(fidEPS, CX(X2) & " " & CYY(Y2) & " lineto")
                PrintLine(fidEPS, CX(X1) & " " & CYY(Y2) & " lineto")
                PrintLine(fidEPS, "closepath fill")

                PrintLine(fidEPS, "grestore")
            End If
        End If

        'パス情報初期
        bPathOpen = False
        bEpsPathOpen = False

        'メタファイル初期状態
        hPenOrg = 0
        hBrushOrg = 0
        hFontOrg = 0
        'DrawModeはウインドウクラスに関するものなので、メタファイル作成時に初期化は行われない。

        'ビジュアル的な属性のHDC上で作成する
        UpdatePen()
        UpdateBrush()
        UpdateFont()
        UpdateBackColor()
        UpdateTransparent()
        UpdatePolyFillMode()
        UpdateDrawMode()
        UpdateTextAlign()
    End Sub
    Public Sub StartDraw(ByVal Bounds As RectangleF, Optional ByVal ScaleFactor As Single = 1)
        ' Right and Bottom become X2 and Y2, so a negative height reverses the Y axis just as
        ' StartDraw(X1, Y1, X2, Y2) would.
        Me.StartDraw(Bounds.X, Bounds.Y, Bounds.Right, Bounds.Bottom, ScaleFactor)
    End Sub

    '拡張メタファイルの消去
    Public Sub ClearDraw()
        ' Discards the recording and any finished metafile, repaints, and leaves hEmf and hdcEmf
        ' at 0. Drawing calls then do nothing until the next start, and Paint shows only the
        ' background.
        If hdcEmf <> 0 Then
            hEmf = CloseEnhMetaFile(hdcEmf)
            hdcEmf = 0
        End If
        If hEmf <> 0 Then
            DeleteEnhMetaFile(hEmf)
            hEmf = 0
        End If
        Refresh()
    End Sub

    'メタファイル作成の終了
    Public Sub EndDraw()
        ' Stock objects are selected back before closing so that the control can delete the pen,
        ' brush and font it created; CloseEnhMetaFile then turns the recording into hEmf.
        If hdcEmf <> 0 Then
            'Pen、Brush、Fontのオブジェクトを戻す
            RestorePen()
            RestoreBrush()
            RestoreFont()

            'メタファイル作成の終了
            hEmf = CloseEnhMetaFile(hdcEmf)
            hdcEmf = 0
            '拡張メタファイルの作成終了

            If fidEPS <> 0 Then
                '最後の処理
                If bEpsPathOpen Then
                    'パスオブジェクトは無視
                    PrintLine(fidEPS, "stroke")
                    bEpsPathOpen = False
                End If

                ' The EPS file is closed only here or when StartDraw restarts, so all EPS text of
                ' one drawing goes into one file.
                FileClose(fidEPS)
                fidEPS = 0
            End If
        End If


        ' hdcPath is zeroed before the release so that the next start does not release the same
        ' HDC again; this part runs even when no recording was open.
        hdcPath = 0
        pGraphics.ReleaseHdc()
        pGraphics.Dispose()

        '再描画
        Refresh()
    End Sub

    'メタファイル座標の設定、拡張メタファイルの再開
    Public Sub AppendDraw( _
            ByVal X1 As Single, ByVal Y1 As Single, _
            ByVal X2 As Single, ByVal Y2 As Single, _
            Optional ByVal ScaleFactor As Single = 1)
        '古いメタファイルの終了
        If hdcEmf <> 0 Then
            ' AppendDraw continues a drawing under a new mapping. The current recording is closed
            ' into hEmf, a new metafile is created with the new frame, and the old drawing is
            ' played into it before the pen, brush and font are reselected. Unlike StartDraw, it
            ' leaves the EPS file and the background alone.
            hEmf = CloseEnhMetaFile(hdcEmf)
            hdcEmf = 0
        End If

        'スケーリング値
        Dim rcEmfClip(3) As Integer
        With Me.ClientSize
            ksc = ScaleFactor
            rcEmf(2) = .Width * ksc
            rcEmf(3) = .Height * ksc
            rcEmfClip(2) = .Width * ksc
            rcEmfClip(3) = .Height * ksc

            'スケーリング数値
            zx = X1
            kx = rcEmf(2) / (X2 - X1)
            zy = Y1
            zyy = Y2
            ky = rcEmf(3) / (Y2 - Y1)
            zw = X2 - X1
            zh = Y2 - Y1
        End With


        'ピクセル単位からメタファイルのメートル単位への変換
        Dim p As Graphics = Me.CreateGraphics
        Dim hdc As Integer = p.GetHdc
        rcEmf(2) *= GetDeviceCaps(hdc, 4) * 100 / GetDeviceCaps(hdc, 8)
        rcEmf(3) *= GetDeviceCaps(hdc, 6) * 100 / GetDeviceCaps(hdc, 10)
        p.ReleaseHdc()
        hdcEmf = CreateEnhMetaFileA(0, 0, rcEmf(0), "EmfBox Control (C) 2001-2009 Example Author")
        If hdcPath <> 0 Then pGraphics.ReleaseHdc() : pGraphics.Dispose()
        pGraphics = picPath.CreateGraphics
        hdcPath = pGraphics.GetHdc

        'メタファイルの再生
        If hEmf <> 0 Then
            ' Replaying and then deleting makes the old drawing the first records of the new
            ' metafile, so hEmf is 0 while the recording is open.
            PlayEnhMetaFile(hdcEmf, hEmf, rcEmfClip(0))
            DeleteEnhMetaFile(hEmf)
            hEmf = 0
        End If
    
        'ビジュアル的な属性のHDC上で作成する
        UpdatePen()
        UpdateBrush()
        UpdateFont()
        UpdateBackColor()
        UpdateTransparent()
        UpdatePolyFillMode()
        UpdateDrawMode()
        UpdateTextAlign()
    End Sub
    Public Sub AppendDraw(ByVal Bounds As RectangleF, Optional ByVal ScaleFactor As Single = 1)
        Me.AppendDraw(Bounds.X, Bounds.Y, Bounds.Right, Bounds.Bottom, ScaleFactor)
    End Sub

    'スケール変換を行わないAppendDraw
    '成功するとTrueを返す
    Public Function ResumeDraw() As Boolean
        ' Reopens a drawing without changing kx, ky or ksc. A recording in progress is first
        ' closed into hEmf. With no metafile or no stored frame, the function returns False and
        ' opens nothing.
        If hdcEmf <> 0 Then
            hEmf = CloseEnhMetaFile(hdcEmf)
            hdcEmf = 0
        End If
        If hEmf = 0 Or rcEmf(2) = 0 Or rcEmf(3) = 0 Then Exit Function

        ' The replay rectangle is the client size times the stored ksc, in pixels, while rcEmf
        ' keeps the .01 mm frame from the last StartDraw or AppendDraw.
        Dim rcEmfClip(3) As Integer
        With Me.ClientSize
            rcEmfClip(2) = .Width * ksc
            rcEmfClip(3) = .Height * ksc
        End With

        hdcEmf = CreateEnhMetaFileA(0, 0, rcEmf(0), "EmfBox Control (C) 2001-2009 Example Author")
        If hdcPath <> 0 Then pGraphics.ReleaseHdc() : pGraphics.Dispose()
        pGraphics = picPath.CreateGraphics
        hdcPath = pGraphics.GetHdc

        If hEmf <> 0 Then
            ' The records are replayed one by one through MyMetaFileProc instead of
            ' PlayEnhMetaFile, then the old handle is deleted.
            EnumEnhMetaFile(hdcEmf, hEmf, AddressOf MyMetaFileProc, 0, rcEmfClip(0))
            DeleteEnhMetaFile(hEmf)
            hEmf = 0
        End If
    
        'ビジュアル的な属性のHDC上で作成する
        UpdatePen()
        UpdateBrush()
        UpdateFont()
        UpdateBackColor()
        UpdateTransparent()
        UpdatePolyFillMode()
        UpdateDrawMode()
        UpdateTextAlign()

        ' Reached only after a new recording has been opened.
        ResumeDraw = True
    End Function

    'メタファイル座標の再設定
    Public Sub ChangeScale( _
            ByVal X1 As Single, ByVal Y1 As Single, _
            ByVal X2 As Single, ByVal Y2 As Single)
        ' Changes only the mapping used by later drawing calls; the open recording and its frame
        ' stay as they are. Example: ClientSize 200 × 100, ksc 1 and ChangeScale(0, 0, 20, 10)
        ' give kx = 200 / 20 = 10 and ky = 100 / 10 = 10.
        Dim rcEmfClip(3) As Integer
        With Me.ClientSize
            rcEmfClip(2) = .Width * ksc
            rcEmfClip(3) = .Height * ksc

            'スケーリング数値
            zx = X1
            kx = rcEmfClip(2) / (X2 - X1)
            zy = Y1
            zyy = Y2
            ky = rcEmfClip(3) / (Y2 - Y1)
            zw = X2 - X1
            zh = Y2 - Y1
        End With
    End Sub
    Public Sub ChangeScale(ByVal Bounds As RectangleF)
        Me.ChangeScale(Bounds.X, Bounds.Y, Bounds.Right, Bounds.Bottom)
    End Sub

    'メタファイルの表示（メタファイルの描画領域及びオブジェクト状態を保持）
    Public Sub Play(ByVal hdcTarget As Integer)
        ' Plays into rcPlay, which PlayX1..PlayY2, PlayBounds or PlayGetRect must have set; GDI
        ' stretches the metafile frame over that rectangle.
        If hEmf = 0 Then Exit Sub
        If rcPlay(0) = rcPlay(2) Then
            MsgBox("Playメソッドを実行する前に、PlayX1、PlayY1、PlayX2、PlayY2プロパティを設定する必要があります。", _
                MsgBoxStyle.Information, Nothing)
        Else
            PlayEnhMetaFile(hdcTarget, hEmf, rcPlay(0))
        End If
    End Sub
    ''' <summary>
    ''' Explicit target rectangle in pixels; a zero width or height is refused with a message.
    ''' </summary>
    Public Sub Play(ByVal hdcTarget As Integer, ByVal X1 As Integer, ByVal Y1 As Integer, _
            ByVal X2 As Integer, ByVal Y2 As Integer)
        If hEmf = 0 Then Exit Sub
        If X1 = X2 Or Y1 = Y2 Then
            MsgBox("Playメソッドの描画先範囲が不適切です。", MsgBoxStyle.Exclamation, Nothing)
            Exit Sub
        End If
        Dim r(3) As Integer
        r(0) = X1
        r(1) = Y1
        r(2) = X2
        r(3) = Y2
        PlayEnhMetaFile(hdcTarget, hEmf, r(0))
    End Sub
    Public Sub Play(ByVal hdcTarget As Integer, ByVal PlayRect As Rectangle)
        If hEmf = 0 Then Exit Sub
        If PlayRect.Width = 0 Or PlayRect.Height = 0 Then
            MsgBox("Playメソッドの描画先範囲が不適切です。", MsgBoxStyle.Exclamation, Nothing)
            Exit Sub
        End If
        Dim r(3) As Integer
        r(0) = PlayRect.Left
        r(1) = PlayRect.Top
        r(2) = PlayRect.Right
        r(3) = PlayRect.Bottom
        PlayEnhMetaFile(hdcTarget, hEmf, r(0))
    End Sub
    ''' <summary>
    ''' The HDC from GetHdc is released right after playing so that the Graphics can be used again.
    ''' </summary>
    Public Sub Play(ByVal g As Graphics)
        If hEmf = 0 Then Exit Sub
        If rcPlay(0) = rcPlay(2) Then
            MsgBox("Playメソッドを実行する前に、PlayX1、PlayY1、PlayX2、PlayY2プロパティを設定する必要があります。", _
                MsgBoxStyle.Information, Nothing)
        Else
            If g Is Nothing Then Exit Sub
            PlayEnhMetaFile(g.GetHdc, hEmf, rcPlay(0))
            g.ReleaseHdc()
        End If
    End Sub
    Public Sub Play(ByVal g As Graphics, ByVal X1 As Integer, ByVal Y1 As Integer, _
            ByVal X2 As Integer, ByVal Y2 As Integer)
        If hEmf = 0 Then Exit Sub
        If X1 = X2 Or Y1 = Y2 Then
            MsgBox("Playメソッドの描画先範囲が不適切です。", MsgBoxStyle.Exclamation, Nothing)
            Exit Sub
        End If
        If g Is Nothing Then Exit Sub
        Dim r(3) As Integer
        r(0) = X1
        r(1) = Y1
        r(2) = X2
        r(3) = Y2
        PlayEnhMetaFile(g.GetHdc, hEmf, r(0))
        g.ReleaseHdc()
    End Sub
    Public Sub Play(ByVal g As Graphics, ByVal PlayRect As Rectangle)
        If hEmf = 0 Then Exit Sub
        If PlayRect.Width = 0 Or PlayRect.Height = 0 Then
            MsgBox("Playメソッドの描画先範囲が不適切です。", MsgBoxStyle.Exclamation, Nothing)
            Exit Sub
        End If
        If g Is Nothing Then Exit Sub
        Dim r(3) As Integer
        r(0) = PlayRect.Left
        r(1) = PlayRect.Top
        r(2) = PlayRect.Right
        r(3) = PlayRect.Bottom
        PlayEnhMetaFile(g.GetHdc, hEmf, r(0))
        g.ReleaseHdc()
    End Sub

    '再生領域のキャンバスからの獲得
    Public Sub PlayGetRect(ByVal hwndTarget As Integer)
        ' GetClientRect gives a left and top of 0, and a right and bottom equal to the window's
        ' client width and height.
        GetClientRect(hwndTarget, rcPlay(0))
    End Sub

#End Region

#Region "公開プロパティ"

    'ピクセル座標による再生領域の設定、取得
    <System.ComponentModel.Description("描画先の左端座標を設定または取得します。（ピクセル単位）"), _
    System.ComponentModel.Browsable(False), _
    System.ComponentModel.DesignerSerializationVisibility( _
        System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Public Property PlayX1() As Integer
        Get
            Return rcPlay(0)
        End Get
        Set(ByVal Value As Integer)
            rcPlay(0) = Value
        End Set
    End Property

    <System.ComponentModel.Description("描画先の上端座標を設定または取得します。（ピクセル単位）"), _
    System.ComponentModel.Browsable(False), _
    System.ComponentModel.DesignerSerializationVisibility( _
        System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Public Property PlayY1() As Integer
        Get
            Return rcPlay(1)
        End Get
        Set(ByVal Value As Integer)
            rcPlay(1) = Value
        End Set
    End Property

    <System.ComponentModel.Description("描画先の右端座標を設定または取得します。（ピクセル単位）"), _
    System.ComponentModel.Browsable(False), _
    System.ComponentModel.DesignerSerializationVisibility( _
        System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Public Property PlayX2() As Integer
        Get
            Return rcPlay(2)
        End Get
        Set(ByVal Value As Integer)
            rcPlay(2) = Value
        End Set
    End Property

    <System.ComponentModel.Description("描画先の下端座標を設定または取得します。（ピクセル単位）"), _
    System.ComponentModel.Browsable(False), _
    System.ComponentModel.DesignerSerializationVisibility( _
        System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Public Property PlayY2() As Integer
        Get
            Return rcPlay(3)
        End Get
        Set(ByVal Value As Integer)
            rcPlay(3) = Value
        End Set
    End Property


    <System.ComponentModel.Description("描画先の座標を設定または取得します。（ピクセル単位）"), _
        System.ComponentModel.Browsable(False), _
    System.ComponentModel.DesignerSerializationVisibility( _
        System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Public Property PlayBounds() As Rectangle
        Get
            ' rcPlay stores edges, so the getter rebuilds the rectangle with FromLTRB and the
            ' setter stores Right and Bottom.
            Return System.Drawing.Rectangle.FromLTRB(rcPlay(0), rcPlay(1), rcPlay(2), rcPlay(3))
        End Get
        Set(ByVal Value As Rectangle)
            rcPlay(0) = Value.X
            rcPlay(1) = Value.Y
            rcPlay(2) = Value.Right
            rcPlay(3) = Value.Bottom
        End Set
    End Property

    '拡張メタファイルの出力（プロパティで取得）
    <System.ComponentModel.Description("作成したメタファイルを取得します。（読み取り専用）"), _
        System.ComponentModel.Browsable(False)> _
    Public ReadOnly Property EmfPicture() As Imaging.Metafile
        Get
            ' Each read makes a new copy of hEmf. Passing True lets the returned Metafile delete
            ' that copy when it is disposed, so the caller can dispose it without affecting the
            ' control. The property returns Nothing when no drawing is finished.
            If hEmf <> 0 Then
                Dim hE As IntPtr = CopyEnhMetaFileA(hEmf, 0)
                EmfPicture = New Imaging.Metafile(hE, True)
                RegCheck("EmfPictureプロパティが参照")
            Else
                EmfPicture = Nothing
            End If
        End Get
    End Property
    '----------------------------------------------------------------------

#Region "データの制御"
    'DataX,DataY
    <System.ComponentModel.Description("Xデータを設定または取得します。"), _
        System.ComponentModel.Browsable(False)> _
    Default Public Property DataX(ByVal Index As Integer) As Single
        Get
            ' Default property over the point buffer. It indexes dx directly, so an index between
            ' dn and the allocated length is accepted, and a read after ClearData fails because
            ' the array is Nothing.
            DataX = dx(Index)
        End Get
        Set(ByVal Value As Single)
            dx(Index) = Value
        End Set
    End Property
    <System.ComponentModel.Description("Yデータを設定または取得します。"), _
        System.ComponentModel.Browsable(False)> _
    Public Property DataY(ByVal Index As Integer) As Single
        Get
            DataY = dy(Index)
        End Get
        Set(ByVal Value As Single)
            dy(Index) = Value
        End Set
    End Property
    <System.ComponentModel.Description("(X,Y)データを設定または取得します。")> _
    Public Property DataPoint(ByVal Index As Integer) As PointF
        Get
            Return New PointF(dx(Index), dy(Index))
        End Get
        Set(ByVal value As PointF)
            dx(Index) = value.X
            dy(Index) = value.Y
        End Set
    End Property

    <System.ComponentModel.Description("データ数を取得します。（読み取り専用）"), _
        System.ComponentModel.Browsable(False)> _
    Public ReadOnly Property DataCount() As Integer
        Get
            Return dn
        End Get
    End Property
#End Region

#Region "表示属性"
    '「ペン」属性
    <System.ComponentModel.Description("線や文字列の色を設定または取得します。"), _
     System.ComponentModel.DefaultValue(GetType(Color), "Black")> _
    Public Shadows Property ForeColor() As Color
        Get
            Return Me.pForeColor
        End Get
        Set(ByVal Value As Color)
            ' An empty Color is ignored. During a recording UpdatePen reselects the pen at once
            ' and also sets the text colour, so only later drawing uses the new colour.
            If Value = Nothing Then Exit Property
            pForeColor = Value
            UpdatePen()
        End Set
    End Property

    '「ブラシ」属性
    <System.ComponentModel.Description("塗りつぶしの前景色を設定または取得します。"), _
     System.ComponentModel.DefaultValue(GetType(Color), "Black")> _
    Public Property FillColor() As Color
        Get
            Return pFillColor
        End Get
        Set(ByVal Value As Color)
            ' An empty Color is ignored; UpdateBrush rebuilds the brush for later figures.
            If Value = Nothing Then Exit Property
            pFillColor = Value
            UpdateBrush()
        End Set
    End Property

    <System.ComponentModel.Description("塗りつぶしに使うビットマップを設定または取得します。"), _
        System.ComponentModel.DefaultValue(GetType(Bitmap), "Nothing")> _
    Public Property FillStyleBitmap() As Bitmap
        Get
            ' Returns a clone, so the caller can dispose the result without affecting the stored
            ' bitmap.
            If pFSBitmap Is Nothing Then
                Return Nothing
            Else
                Return CType(pFSBitmap.Clone, Bitmap)
            End If
        End Get
        Set(ByVal Value As Bitmap)
            ' The stored bitmap is disposed and replaced by a clone of the value, so the caller
            ' keeps ownership of the bitmap it passed in.
            If pFSBitmap IsNot Nothing Then pFSBitmap.Dispose()
            If Value Is Nothing Then
                pFSBitmap = Nothing
            Else
                pFSBitmap = CType(Value.Clone, Bitmap)
            End If
            UpdateBrush()
        End Set
    End Property

    'コントロールの背景色
    <System.ComponentModel.Description("コントロールの背景色を設定または取得します。"), _
     System.ComponentModel.DefaultValue(GetType(Color), "Control")> _
    Public Overrides Property BackColor() As Color
        Get
            Return MyBase.BackColor
        End Get
        Set(ByVal Value As Color)
            ' An empty Color is ignored. The new colour becomes the GDI background unless
            ' FillBackColor is set, and the control repaints when a finished drawing is shown.
            If Value = Nothing Then Exit Property
            MyBase.BackColor = Value
            UpdateBackColor()
            If hEmf <> 0 Then Refresh()
        End Set
    End Property

    '塗りつぶしの背景色
    <System.ComponentModel.Description("塗りつぶしの背景色を設定または取得します。"), _
     System.ComponentModel.DefaultValue(GetType(Color), "Nothing")> _
    Public Property FillBackColor() As Color
        Get
            Return pFillBackColor
        End Get
        Set(ByVal Value As Color)
            ' Setting an empty Color makes UpdateBackColor fall back to BackColor.
            pFillBackColor = Value
            UpdateBackColor()
        End Set
    End Property

    '「ペン」属性
    <System.ComponentModel.Description("線のスタイルを設定または取得します。"), _
        System.ComponentModel.DefaultValue(GetType(DrawStyleConstants), "Solid")> _
    Public Property DrawStyle() As DrawStyleConstants
        Get
            Return pDrawStyle
        End Get
        Set(ByVal Value As DrawStyleConstants)
            pDrawStyle = Value
            UpdatePen()
        End Set
    End Property

    <System.ComponentModel.Description("線の描画モードを設定または取得します。"), _
        System.ComponentModel.DefaultValue(GetType(DrawModeConstants), "CopyPen")> _
    Public Property DrawMode() As DrawModeConstants
        Get
            Return pDrawMode
        End Get
        Set(ByVal Value As DrawModeConstants)
            pDrawMode = Value
            UpdateDrawMode()
        End Set
    End Property

    '「ブラシ」属性
    <System.ComponentModel.Description("塗りつぶしのスタイルを設定または取得します。"), _
        System.ComponentModel.DefaultValue(GetType(FillStyleConstants), "Transparent")> _
    Public Property FillStyle() As FillStyleConstants
        Get
            Return pFillStyle
        End Get
        Set(ByVal Value As FillStyleConstants)
            pFillStyle = Value
            UpdateBrush()
        End Set
    End Property

    '「ペン」属性
    <System.ComponentModel.Description("線の太さを設定または取得します。"), _
     System.ComponentModel.DefaultValue(1)> _
    Public Property DrawWidth() As Integer
        Get
            Return pDrawWidth
        End Get
        Set(ByVal Value As Integer)
            On Error Resume Next
            ' UpdatePen passes the width to CreatePen or ExtCreatePen and, while EPS is open,
            ' writes the new line width.
            pDrawWidth = Value
            UpdatePen()
        End Set
    End Property

#End Region

#Region "拡張スタイル"

    <System.ComponentModel.Description("本コントロールのパスワードを設定します。パスワードを設定した状態でソースプログラムを第三者に渡すことは避けてください。")> _
    Public Property Password() As String
        Get
            ' The getter reports only whether a valid password is held, never the value itself.
            If IsPasswordOK() Then
                Return "Password is set."
            Else
                Return "Password is not set."
            End If
        End Get
        Set(ByVal Value As String)
            ' The value is upper-cased before the check. A valid value is written to the user's
            ' saved settings when it differs from them, and it stops RegCheck messages for this
            ' control; an invalid value clears the field.
            pPassword = UCase(value)
            If IsPasswordOK() Then
                If GetSetting("EmfBoxControl", "Settings", _
                        "Password", "") <> pPassword Then SaveSetting("EmfBoxControl", _
                        "Settings", "Password", pPassword)
                pInternalLocation = True
            Else
                pPassword = String.Empty
            End If
        End Set
    End Property

    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never), _
        System.ComponentModel.Browsable(False), _
        System.Diagnostics.DebuggerBrowsable(System.Diagnostics.DebuggerBrowsableState.Never)> _
    Public Property InternalLocation() As Boolean
        Get
            Return pInternalLocation
        End Get
        Set(ByVal value As Boolean)
            ' Can only be turned on; setting False leaves the field unchanged.
            If value = True Then
                pInternalLocation = True
            End If
        End Set
    End Property

    <System.ComponentModel.Description("文字の背景を透明にするかどうかを設定または取得します。"), _
        System.ComponentModel.DefaultValue(False)> _
    Public Property FontTransparent() As Boolean
        Get
            Return pFontTransparent
        End Get
        Set(ByVal Value As Boolean)
            pFontTransparent = Value
            UpdateTransparent()
        End Set
    End Property

    '「ブラシ」属性
    <System.ComponentModel.Description("多角形の塗りつぶしモードを設定または取得します。"), _
        System.ComponentModel.DefaultValue(False)> _
    Public Property PolyFillWinding() As Boolean
        Get
            Return pPolyFillWinding
        End Get
        Set(ByVal Value As Boolean)
            ' Also chooses between fill and eofill, and between clip and eoclip, in the EPS
            ' output.
            pPolyFillWinding = Value
            UpdatePolyFillMode()
        End Set
    End Property

    '「ペン」属性
    <System.ComponentModel.Description("幾何学ペンを設定または取得します。"), _
        System.ComponentModel.DefaultValue(False)> _
    Public Property GeometricPen() As Boolean
        Get
            Return pGeometricPen
        End Get
        Set(ByVal Value As Boolean)
            ' When True, UpdatePen builds the pen with ExtCreatePen, so GeometricEndCap,
            ' GeometricJoin and GeometricMiterLimit apply; otherwise CreatePen makes a pen that
            ' ignores them.
            pGeometricPen = Value
            UpdatePen()
        End Set
    End Property

    <System.ComponentModel.Description("幾何学ペンの終端キャップを設定または取得します。"), _
        System.ComponentModel.DefaultValue(GetType(EndCapConstants), "Round")> _
    Public Property GeometricEndCap() As EndCapConstants
        Get
            Return pEndCap
        End Get
        Set(ByVal Value As EndCapConstants)
            pEndCap = Value
            UpdatePen()
        End Set
    End Property

    <System.ComponentModel.Description("幾何学ペンの接合を設定または取得します。"), _
        System.ComponentModel.DefaultValue(GetType(JoinConstants), "Round")> _
    Public Property GeometricJoin() As JoinConstants
        Get
            Return pJoin
        End Get
        Set(ByVal Value As JoinConstants)
            pJoin = Value
            UpdatePen()
        End Set
    End Property

    <System.ComponentModel.Description("幾何学ペンのマイター接合限界を設定または取得します。"), _
        System.ComponentModel.DefaultValue(GetType(Single), "10")> _
    Public Property GeometricMiterLimit() As Single
        Get
            Return pMiterLimit
        End Get
        Set(ByVal Value As Single)
            ' 10 counts as unchanged, because UpdatePen calls SetMiterLimit only for other values.
            pMiterLimit = Value
            UpdatePen()
        End Set
    End Property

    '「文字」属性
    <System.ComponentModel.Description("文字列の配置を設定または取得します。"), _
        System.ComponentModel.DefaultValue(GetType(TextAlignConstants), "LeftTop")> _
    Public Property TextAlign() As TextAlignConstants
        Get
            Return pTextAlign
        End Get
        Set(ByVal Value As TextAlignConstants)
            ' UpdateTextAlign applies the value to both hdcEmf and hdcPath, and DrawText also
            ' reads it for the EPS alignment.
            pTextAlign = Value
            UpdateTextAlign()
        End Set
    End Property

    <System.ComponentModel.Description("文字列の描画開始位置にCP (Current Position) を使うかどうかを設定または取得します。"), _
        System.ComponentModel.DefaultValue(False)> _
    Public Property TextUseCP() As Boolean
        Get
            Return pTextUseCP
        End Get
        Set(ByVal Value As Boolean)
            ' UpdateTextAlign adds the current-position flag. In EPS output DrawText then skips
            ' its own moveto, so the text continues from the current point.
            pTextUseCP = Value
            UpdateTextAlign()
        End Set
    End Property

    <System.ComponentModel.Description("このコントロールのバージョン情報を返します。"), _
        System.ComponentModel.DefaultValue("3.3")> _
    Public Property Version() As String
        Get
            ' Reports the major and minor parts of the application version; the setter discards
            ' its value.
            Return My.Application.Info.Version.Major & "." & _
                My.Application.Info.Version.Minor
        End Get
        Set(ByVal value As String)

        End Set
    End Property

    '描画終了後にデータをクリアするかどうか
    <System.ComponentModel.Description("折れ線や多角形の描画後に自動的にデータをクリアするかどうかを設定または取得します。"), _
        System.ComponentModel.DefaultValue(False)> _
    Public Property DataClear() As Boolean
        Get
            Return pDataClear
        End Get
        Set(ByVal Value As Boolean)
            pDataClear = Value
        End Set
    End Property

    '座標値を返す
    <System.ComponentModel.Description("メタファイル座標の左端座標を取得します。（読み取り専用）"), _
        System.ComponentModel.Browsable(False)> _
    Public ReadOnly Property ScaleLeft() As Single
        Get
            Return zx
        End Get
    End Property

    <System.ComponentModel.Description("メタファイル座標の横幅を取得します。（読み取り専用）"), _
        System.ComponentModel.Browsable(False)> _
    Public ReadOnly Property ScaleWidth() As Single
        Get
            Return zw
        End Get
    End Property
    <System.ComponentModel.Description("メタファイル座標の上端座標を取得します。（読み取り専用）"), _
        System.ComponentModel.Browsable(False)> _
    Public ReadOnly Property ScaleTop() As Single
        Get
            Return zy
        End Get
    End Property
    <System.ComponentModel.Description("メタファイル座標の高さを取得します。（読み取り専用）"), _
        System.ComponentModel.Browsable(False)> _
    Public ReadOnly Property ScaleHeight() As Single
        Get
            Return zh
        End Get
    End Property

    <System.ComponentModel.Description("メタファイルの座標を示すRectangleF型を取得します。（読み取り専用）"), _
        System.ComponentModel.Browsable(False)> _
    Public ReadOnly Property ScaleBounds() As RectangleF
        Get
            ' Width and height are the raw X2 - X1 and Y2 - Y1, so they are negative for a
            ' reversed axis.
            Return New RectangleF(zx, zy, zw, zh)
        End Get
    End Property

    '文字の回転角度は0～360°まで（0～360の範囲を越える値は0～360へ正規化する）
    '連続変更は不可
    <System.ComponentModel.Description("文字の回転角度を設定または取得します。（0～360°）"), _
        System.ComponentModel.DefaultValue(GetType(Single), "0")> _
    Public Property FontRotation() As Single
        Get
            Return pFontRotation
        End Get
        Set(ByVal Value As Single)
            ' Normalizes the angle to at least 0 and less than 360. Example: -30 becomes 330 and
            ' 725 becomes 5. UpdateFont then stores the angle in tenths of a degree, so 33.5
            ' becomes an escapement of 335.
            Do While Value < 0
                Value += 360
            Loop
            Do While Value >= 360
                Value -= 360
            Loop
            pFontRotation = Value
            UpdateFont()
        End Set
    End Property

    'フォント
    <System.ComponentModel.Description("フォント名を設定または取得します。（実行時のみ）"), _
        System.ComponentModel.DesignerSerializationVisibility( _
            System.ComponentModel.DesignerSerializationVisibility.Hidden), _
        System.ComponentModel.Browsable(False)> _
    Public Property FontName() As String
        Get
            Return MyBase.Font.Name
        End Get
        Set(ByVal value As String)
            ' Keeps the size and style; assigning a new Font raises FontChanged, which runs
            ' UpdateFont.
            If value = Font.Name Then Exit Property
            MyBase.Font = New Font(value, MyBase.Font.SizeInPoints, _
                MyBase.Font.Style, GraphicsUnit.Point)
        End Set
    End Property

    <System.ComponentModel.Description("フォントのサイズを設定または取得します。（実行時のみ）"), _
        System.ComponentModel.DesignerSerializationVisibility( _
            System.ComponentModel.DesignerSerializationVisibility.Hidden), _
        System.ComponentModel.Browsable(False)> _
    Public Property FontSize() As Single
        Get
            Return MyBase.Font.SizeInPoints
        End Get
        Set(ByVal value As Single)
            With MyBase.Font
                ' Keeps the family and style and takes the new size in points.
                MyBase.Font = New Font(.FontFamily, value, .Style, GraphicsUnit.Point)
            End With
        End Set
    End Property

    <System.ComponentModel.Description("フォントの太字属性を設定または取得します。（実行時のみ）"), _
        System.ComponentModel.DesignerSerializationVisibility( _
            System.ComponentModel.DesignerSerializationVisibility.Hidden), _
        System.ComponentModel.Browsable(False)> _
    Public Property FontBold() As Boolean
        Get
            Return MyBase.Font.Bold
        End Get
        Set(ByVal value As Boolean)
            If value <> MyBase.Font.Bold Then
                ' The inequality check means the Xor moves the bold bit to the requested value and
                ' leaves the other style bits alone.
                MyBase.Font = New Font(MyBase.Font, MyBase.Font.Style Xor FontStyle.Bold)
            End If
        End Set
    End Property

    <System.ComponentModel.Description("フォントの斜体属性を設定または取得します。（実行時のみ）"), _
        System.ComponentModel.DesignerSerializationVisibility( _
            System.ComponentModel.DesignerSerializationVisibility.Hidden), _
        System.ComponentModel.Browsable(False)> _
    Public Property FontItalic() As Boolean
        Get
            Return MyBase.Font.Italic
        End Get
        Set(ByVal value As Boolean)
            If value <> MyBase.Font.Italic Then
                MyBase.Font = New Font(MyBase.Font, MyBase.Font.Style Xor FontStyle.Italic)
            End If
        End Set
    End Property

    <System.ComponentModel.Description("フォントの取消線属性を設定または取得します。（実行時のみ）"), _
        System.ComponentModel.DesignerSerializationVisibility( _
            System.ComponentModel.DesignerSerializationVisibility.Hidden), _
        System.ComponentModel.Browsable(False)> _
    Public Property FontStrikeout() As Boolean
        Get
            Return MyBase.Font.Strikeout
        End Get
        Set(ByVal value As Boolean)
            If value <> MyBase.Font.Strikeout Then
                MyBase.Font = New Font(MyBase.Font, MyBase.Font.Style Xor FontStyle.Strikeout)
            End If
        End Set
    End Property

    <System.ComponentModel.Description("フォントの下線属性を設定または取得します。（実行時のみ）"), _
        System.ComponentModel.DesignerSerializationVisibility( _
            System.ComponentModel.DesignerSerializationVisibility.Hidden), _
        System.ComponentModel.Browsable(False)> _
    Public Property FontUnderline() As Boolean
        Get
            Return MyBase.Font.Underline
        End Get
        Set(ByVal value As Boolean)
            If value <> MyBase.Font.Underline Then
                MyBase.Font = New Font(MyBase.Font, MyBase.Font.Style Xor FontStyle.Underline)
            End If
        End Set
    End Property

    <System.ComponentModel.Description("フォントのスタイルを一括して設定または取得します。（実行時のみ）"), _
        System.ComponentModel.DesignerSerializationVisibility( _
            System.ComponentModel.DesignerSerializationVisibility.Hidden), _
        System.ComponentModel.Browsable(False)> _
    Public Property FontStyle() As FontStyle
        Get
            Return MyBase.Font.Style
        End Get
        Set(ByVal value As System.Drawing.FontStyle)
            If value <> MyBase.Font.Style Then
                MyBase.Font = New Font(MyBase.Font, value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Three-state arguments for ChangeFont; NoOperation keeps the current style bit.
    ''' </summary>
    Public Enum BoolNopConstants
        SetToFalse = 0
        SetToTrue = 1
        NoOperation = 2
    End Enum
    Public Sub ChangeFont(Optional ByVal sName As String = "", Optional ByVal pSize As Single = 0, _
            Optional ByVal bBold As BoolNopConstants = BoolNopConstants.NoOperation, _
            Optional ByVal bItalic As BoolNopConstants = BoolNopConstants.NoOperation)
        ' Applies several font changes with at most one new Font, so FontChanged and UpdateFont
        ' run once. An empty name or a size of 0 keeps the current value.
        Dim f As FontStyle = MyBase.Font.Style
        If sName = "" Then sName = MyBase.Font.Name
        If pSize = 0 Then pSize = MyBase.Font.SizeInPoints

        If bBold <> BoolNopConstants.NoOperation Then
            ' Or followed by Xor clears the bit whatever its previous state. Example: with Bold |
            ' Italic and bBold = SetToFalse, Or keeps Bold and Xor removes it, leaving Italic.
            f = f Or FontStyle.Bold
            If bBold = BoolNopConstants.SetToFalse Then f = f Xor FontStyle.Bold
        End If
        If bItalic <> BoolNopConstants.NoOperation Then
            f = f Or FontStyle.Italic
            If bItalic = BoolNopConstants.SetToFalse Then f = f Xor FontStyle.Italic
        End If

        Dim fChange As Boolean = False
        If sName <> MyBase.Font.Name Then fChange = True
        If pSize <> MyBase.Font.SizeInPoints Then fChange = True
        If f <> MyBase.Font.Style Then fChange = True

        If fChange Then
            MyBase.Font = New Font(sName, pSize, f, GraphicsUnit.Point)
        End If
    End Sub

#End Region

    '背景の塗りつぶし
    <System.ComponentModel.Description("メタファイルの背景をBackColorプロパティの示す背景色で塗りつぶすかどうかを設定または取得します。"), _
        System.ComponentModel.DefaultValue(False)> _
    Public Property BackFill() As Boolean
        Get
            Return pBackFill
        End Get
        Set(ByVal Value As Boolean)
            ' Only StartDraw reads this, so a change applies to the next drawing.
            pBackFill = Value
        End Set
    End Property

#End Region

#Region "クリップボードへの出力"

    '拡張メタファイルのコピー
    Public Sub Copy()
        ' Puts a copy of the finished metafile on the clipboard through myCopy, then may show the
        ' registration message.
        If hEmf = 0 Then Exit Sub
        myCopy()
        RegCheck("Copyメソッドが実行")
    End Sub
    ''' <summary>
    ''' Shows the registration message unless the internal flag is set, the current password is
    ''' valid, or a valid one is found in the saved settings, checked in that order; the saved value
    ''' replaces pPassword along the way.
    ''' </summary>
    Private Sub RegCheck(ByVal msg As String)
        'パスワードが設定されていますか？
        If pInternalLocation Then Exit Sub
        If IsPasswordOK() Then Exit Sub
        pPassword = GetSetting("EmfBoxControl", "Settings", _
                "Password", "")
        If IsPasswordOK() Then Exit Sub
        MsgBox(msg & "されました。" & vbCrLf & "シェアウェア登録を行ってPasswordプロパティを設定すれば、このメッセージは表示されなくなります。", MsgBoxStyle.OkOnly, cMsgTitle)
    End Sub
    ''' <summary>
    ''' Accepts only a seven-character value whose three pieces match fixed text. The length is
    ''' tested first so that the Substring calls stay in range.
    ''' </summary>
    Private Function IsPasswordOK() As Boolean
        If pPassword.Length <> 7 Then Return False
        If pPassword.Substring(0, 3) = "ENH" AndAlso pPassword.Substring(3, 2) = "MF" AndAlso _
            pPassword.Substring(5, 2) = "OK" Then Return True
        Return False
    End Function

    ''' <summary>
    ''' 14 is the clipboard format for enhanced metafiles. The clipboard is given a copy, so hEmf
    ''' stays usable.
    ''' </summary>
    Private Sub myCopy()
        If hEmf <> 0 Then
            OpenClipboard(0)
            EmptyClipboard()
            SetClipboardData(14, CopyEnhMetaFileA(hEmf, 0))
            CloseClipboard()
        End If
    End Sub

    'ビットマップのコピー
    Public Overloads Sub CopyBitmap()
        ' These overloads default to the client size and a white background.
        Me.CopyBitmap(Me.ClientSize.Width, Me.ClientSize.Height, Color.White)
    End Sub
    Public Overloads Sub CopyBitmap(ByVal Width As Integer, ByVal Height As Integer)
        Me.CopyBitmap(Width, Height, Color.White)
    End Sub
    Public Overloads Sub CopyBitmap(ByVal BackColor As Color)
        Me.CopyBitmap(Me.ClientSize.Width, Me.ClientSize.Height, BackColor)
    End Sub
    Public Overloads Sub CopyBitmap(ByVal Width As Integer, ByVal Height As Integer, _
            ByVal BackColor As Color)
        ' Renders by playing the metafile into a new bitmap with the rectangle 0, 0, Width,
        ' Height, so the picture is stretched to that size. The bitmap is cleared first because
        ' the metafile may not paint its own background.
        If hEmf = 0 Then Exit Sub
        Dim p(3) As Integer
        p(2) = Width
        p(3) = Height
        Dim pic As Bitmap = New Bitmap(p(2), p(3))
        Dim p2 As Graphics = Graphics.FromImage(pic)
        p2.Clear(BackColor)
        Dim hdc As Integer = p2.GetHdc
        PlayEnhMetaFile(hdc, hEmf, p(0))
        p2.ReleaseHdc()
        p2.Dispose()

        My.Computer.Clipboard.Clear()
        My.Computer.Clipboard.SetImage(pic)
        RegCheck("CopyBitmapメソッドが実行")
    End Sub

#End Region

#Region "拡張メタファイルの出力"

    '拡張メタファイルの出力
    Public Sub SaveEmf(ByVal FileName As String)
        If hEmf = 0 Then Exit Sub
        ' The copy written to FileName is closed at once by deleting its returned handle; hEmf
        ' does not change.
        DeleteEnhMetaFile(CopyEnhMetaFileString(hEmf, FileName))
        RegCheck("SaveEmfメソッドが実行")
    End Sub

#End Region

#Region "拡張メタファイルをファイルからの読み込み"
    Public Sub LoadEmf(ByVal FileName As String)
        ' Refused while a recording is open, because the loaded picture replaces hEmf. The file's
        ' metafile is copied so that hEmf does not depend on the Metafile object disposed below.
        If hdcEmf <> 0 Then Exit Sub
        If hEmf <> 0 Then
            DeleteEnhMetaFile(hEmf)
            hEmf = 0
        End If

        Dim P As New Imaging.Metafile(FileName)
        ' GetHenhmetafile hands its handle to the caller, so it is deleted once it is copied.
        Dim hP As IntPtr = P.GetHenhmetafile
        hEmf = CopyEnhMetaFileA(hP, 0)
        DeleteEnhMetaFile(hP)
        P.Dispose()
        Me.Refresh()
    End Sub
#End Region

#Region "メタファイル画像の描画"
    Public Overloads Sub DrawPicture(ByRef picSrc As Bitmap, ByVal X1 As Single, _
            ByVal Y1 As Single, ByVal X2 As Single, ByVal Y2 As Single, _
            Optional ByVal RopCode As RasterOpConstants = RasterOpConstants.SrcCopy, _
            Optional ByVal StretchBltMode As StretchBltConstants = 0)
        ' Stretches a bitmap into the recording over the world rectangle X1..Y2. GetHbitmap makes
        ' a GDI copy of the image, that copy's size sets the source rectangle so the whole image
        ' is used, and a memory DC holds it for StretchBlt. Example: kx = ky = 40 and 0, 0, 5, 5
        ' give a 200 × 200 pixel target.
        Dim hBmp As Integer
        Dim hBmp2 As Integer
        Dim hDCSrc As Integer
        Dim orgObj As Integer
        Dim r(3) As Integer

        If Me.hdcEmf <> 0 Then
            r(0) = CX(X1)
            r(1) = CY(Y1)
            r(2) = CX(X2)
            r(3) = CY(Y2)

            ' 0 keeps whatever stretch mode the DC already has.
            If StretchBltMode <> 0 Then
                SetStretchBltMode(Me.hdcEmf, StretchBltMode)
            End If

            hBmp = picSrc.GetHbitmap
            Dim bi As tagBITMAP
            ' Len(bi) is 28 bytes, the seven Integer fields that GDI fills for a bitmap.
            GetObjectA(hBmp, Len(bi), bi)
            hDCSrc = CreateCompatibleDC(0)
            orgObj = SelectObject(hDCSrc, hBmp)
            ' When the bitmap cannot be selected, a copy made by CopyImage is selected instead.
            If orgObj = 0 Then
                hBmp2 = CopyImage(hBmp, 0, 0, 0, &H4)
                orgObj = SelectObject(hDCSrc, hBmp2)
            End If

            StretchBlt(Me.hdcEmf, r(0), r(1), r(2) - r(0), r(3) - r(1), hDCSrc, _
                0, 0, bi.bmWidth, bi.bmHeight, RopCode)
        End If

        ' The original object goes back into the memory DC before that DC is deleted, and then
        ' both GDI bitmaps are freed.
        SelectObject(hDCSrc, orgObj)
        DeleteDC(hDCSrc)
        If hBmp2 Then DeleteObject(hBmp2)
        If hBmp Then DeleteObject(hBmp)
    End Sub

    Public Overloads Sub DrawPicture(ByRef picSrc As Imaging.Metafile, ByVal X1 As Single, _
            ByVal Y1 As Single, ByVal X2 As Single, ByVal Y2 As Single)
        ' Plays another metafile's records into the recording, scaled to the converted world
        ' rectangle.
        Dim r(3) As Integer

        If Me.hdcEmf = 0 Then Exit Sub

        r(0) = CX(X1)
        r(1) = CY(Y1)
        r(2) = CX(X2)
        r(3) = CY(Y2)

        PlayEnhMetaFile(Me.hdcEmf, picSrc.GetHenhmetafile, r(0))
    End Sub
    Public Overloads Sub DrawPicture(ByRef picSrc As Bitmap, ByVal Bounds As RectangleF, _
            Optional ByVal RopCode As RasterOpConstants = RasterOpConstants.SrcCopy, _
            Optional ByVal StretchBltMode As StretchBltConstants = 0)
        ' X1 and Y1 come from the rectangle's corner, and X2 and Y2 from Right and Bottom.
        DrawPicture(picSrc, Bounds.X, Bounds.Y, Bounds.Right, Bounds.Bottom, RopCode, StretchBltMode)
    End Sub

    Public Overloads Sub DrawPicture(ByRef picSrc As Imaging.Metafile, ByVal Bounds As RectangleF)
        DrawPicture(picSrc, Bounds.X, Bounds.Y, Bounds.Right, Bounds.Bottom)
    End Sub
#End Region

#Region "メタファイルの画像出力"

    'ビットマップの出力
    Public Overloads Sub SaveBitmap(ByVal FileName As String)
        ' These overloads default to the client size, the BMP format and a white background.
        Me.SaveBitmap(FileName, Me.ClientSize.Width, Me.ClientSize.Height, _
            Imaging.ImageFormat.Bmp, Color.White)
    End Sub
    Public Overloads Sub SaveBitmap(ByVal FileName As String, ByVal fmt As Imaging.ImageFormat)
        Me.SaveBitmap(FileName, Me.ClientSize.Width, Me.ClientSize.Height, fmt, Color.White)
    End Sub
    Public Overloads Sub SaveBitmap(ByVal FileName As String, ByVal Width As Integer, ByVal Height As Integer)
        Me.SaveBitmap(FileName, Width, Height, Imaging.ImageFormat.Bmp, Color.White)
    End Sub
    Public Overloads Sub SaveBitmap(ByVal FileName As String, ByVal BackColor As Color)
        Me.SaveBitmap(FileName, Me.ClientSize.Width, Me.ClientSize.Height, _
            Imaging.ImageFormat.Bmp, BackColor)
    End Sub
    Public Overloads Sub SaveBitmap(ByVal FileName As String, ByVal Width As Integer, _
        ByVal Height As Integer, ByVal fmt As Imaging.ImageFormat)
        Me.SaveBitmap(FileName, Width, Height, fmt, Color.White)
    End Sub
    Public Overloads Sub SaveBitmap(ByVal FileName As String, ByVal Width As Integer, _
        ByVal Height As Integer, ByVal BackColor As Color)
        Me.SaveBitmap(FileName, Width, Height, Imaging.ImageFormat.Bmp, BackColor)
    End Sub
    Public Overloads Sub SaveBitmap(ByVal FileName As String, ByVal Width As Integer, ByVal Height As Integer, _
            ByVal fmt As Imaging.ImageFormat, ByVal BackColor As Color)
        ' Renders the same way as CopyBitmap, then saves the bitmap in the chosen format and
        ' disposes it.
        If hEmf = 0 Then Exit Sub
        Dim p(3) As Integer
        p(2) = Width
        p(3) = Height
        Dim pic As Bitmap = New Bitmap(p(2), p(3))
        Dim p2 As Graphics = Graphics.FromImage(pic)
        p2.Clear(BackColor)
        Dim hdc As Integer = p2.GetHdc
        PlayEnhMetaFile(hdc, hEmf, p(0))
        p2.ReleaseHdc()
        p2.Dispose()
        pic.Save(FileName, fmt)
        pic.Dispose()

        RegCheck("SaveBitmapメソッドが実行")
    End Sub

    'ビットマップの再生（プロパティによる出力）
    <System.ComponentModel.Description("作成したメタファイルをビットマップとして取得します。（読み取り専用）"), _
        System.ComponentModel.Browsable(False)> _
    Public Overloads ReadOnly Property BmpPicture() As Bitmap
        Get
            Return Me.BmpPicture(Me.ClientSize.Width, Me.ClientSize.Height, Color.White)
        End Get
    End Property
    Public Overloads ReadOnly Property BmpPicture(ByVal Width As Integer, ByVal Height As Integer) As Bitmap
        Get
            Return Me.BmpPicture(Width, Height, Color.White)
        End Get
    End Property
    Public Overloads ReadOnly Property BmpPicture(ByVal BackColor As Color) As Bitmap
        Get
            Return Me.BmpPicture(Me.ClientSize.Width, Me.ClientSize.Height, BackColor)
        End Get
    End Property
    Public Overloads ReadOnly Property BmpPicture(ByVal Width As Integer, ByVal Height As Integer, _
            ByVal BackColor As Color) As Bitmap
        Get
            ' Returns Nothing when no drawing is finished; otherwise the caller receives a new
            ' bitmap that it owns.
            If hEmf = 0 Then Exit Property
            Dim p(3) As Integer
            p(2) = Width
            p(3) = Height
            Dim pic As Bitmap = New Bitmap(p(2), p(3))
            Dim p2 As Graphics = Graphics.FromImage(pic)
            p2.Clear(BackColor)
            Dim hdc As Integer = p2.GetHdc
            PlayEnhMetaFile(hdc, hEmf, p(0))
            p2.ReleaseHdc()
            p2.Dispose()

            RegCheck("BmpPictureプロパティが参照")
            Return pic
        End Get
    End Property

#End Region

#Region "基本図形"

    '直線
    Public Overloads Sub DrawLine( _
            ByVal X1 As Single, ByVal Y1 As Single, _
            ByVal X2 As Single, ByVal Y2 As Single)
        ' Draws into the metafile, then mirrors the line for EPS. Between BeginPath and EndPath
        ' the line goes onto hdcPath for later conversion; otherwise it is added to the current
        ' EPS path, which is opened if needed. The stroke waits until another figure, a pen change
        ' or EndDraw closes the path, so consecutive lines share one stroke.
        If hdcEmf = 0 Then Exit Sub
        MoveToEx(hdcEmf, CX(X1), CY(Y1), 0)
        LineTo(hdcEmf, CX(X2), CY(Y2))
        If fidEPS Then
            If bPathOpen Then
                MoveToEx(hdcPath, CX(X1), CY(Y1), 0)
                LineTo(hdcPath, CX(X2), CY(Y2))
            Else
                'パスが閉じている
                If bEpsPathOpen = False Then
                    PrintLine(fidEPS, "newpath")
                    bEpsPathOpen = True
                End If
                ' CYY flips Y for the EPS page. Example: zy = 0, zyy = 5 and ky = 40 give CY(1) =
                ' 40 but CYY(1) = 160, the same point measured from the other edge of a 200-pixel
                ' frame.
                PrintLine(fidEPS, CX(X1) & " " & CYY(Y1) & " moveto")
                PrintLine(fidEPS, CX(X2) & " " & CYY(Y2) & " lineto")
            End If
        End If
    End Sub
    Public Overloads Sub DrawLine(ByVal Point1 As PointF, ByVal Point2 As PointF)
        Me.DrawLine(Point1.X, Point1.Y, Point2.X, Point2.Y)
    End Sub

    Public Overloads Sub DrawLineTo(ByVal X As Single, ByVal Y As Single)
        If hdcEmf = 0 Then Exit Sub
        ' LineTo starts at the GDI current position. The EPS side does not track that position, so
        ' a path opened here starts at the world origin, CX(0), CYY(0).
        LineTo(hdcEmf, CX(X), CY(Y))
        If fidEPS Then
            If bPathOpen Then
                LineTo(hdcPath, CX(X), CY(Y))
            Else
                If bEpsPathOpen = False Then
                    'パスが閉じている
                    PrintLine(fidEPS, "newpath")
                    PrintLine(fidEPS, CX(0) & " " & CYY(0) & " moveto")
                    bEpsPathOpen = True
                End If
                PrintLine(fidEPS, CX(X) & " " & CYY(Y) & " lineto")
            End If
        End If
    End Sub
    Public Overloads Sub DrawLineTo(ByVal Point As PointF)
        Me.DrawLineTo(Point.X, Point.Y)
    End Sub

    Public Overloads Sub DrawMoveTo(ByVal X As Single, ByVal Y As Single)
        If hdcEmf = 0 Then Exit Sub
        MoveToEx(hdcEmf, CX(X), CY(Y), 0)
        If fidEPS Then
            If bPathOpen Then
                MoveToEx(hdcPath, CX(X), CY(Y), 0)
            Else
                If bEpsPathOpen = False Then
                    'パスが閉じている
                    PrintLine(fidEPS, "newpath")
                    bEpsPathOpen = True
                End If
                ' A moveto inside an open EPS path starts a new subpath, which the later stroke
                ' includes.
                PrintLine(fidEPS, CX(X) & " " & CYY(Y) & " moveto")
            End If
        End If
    End Sub
    Public Overloads Sub DrawMoveTo(ByVal Point As PointF)
        Me.DrawMoveTo(Point.X, Point.Y)
    End Sub

    '四角
    Private Sub EPSRectangle( _
            ByVal X1 As Integer, ByVal Y1 As Integer, _
            ByVal X2 As Integer, ByVal Y2 As Integer)
        ' Receives EPS coordinates that are already converted. Pending segments are stroked first
        ' so that the rectangle's fill and stroke apply to the rectangle alone.
        If bEpsPathOpen Then PrintLine(fidEPS, "stroke")

        PrintLine(fidEPS, "newpath")
        PrintLine(fidEPS, X1 & " " & Y1 & " moveto")
        PrintLine(fidEPS, X2 & " " & Y1 & " lineto")
        PrintLine(fidEPS, X2 & " " & Y2 & " lineto")
        PrintLine(fidEPS, X1 & " " & Y2 & " lineto")
        PrintLine(fidEPS, "closepath")
        EPSDrawFigure()
    End Sub

    Public Overloads Sub DrawRectangle( _
            ByVal X1 As Single, ByVal Y1 As Single, _
            ByVal X2 As Single, ByVal Y2 As Single)
        If hdcEmf = 0 Then Exit Sub
        ' GDI Rectangle outlines with the pen and fills with the brush; the EPS side reproduces
        ' both through EPSDrawFigure.
        Rectangle(hdcEmf, CX(X1), CY(Y1), CX(X2), CY(Y2))
        If fidEPS Then
            If bPathOpen Then
                Rectangle(hdcPath, CX(X1), CY(Y1), CX(X2), CY(Y2))
            Else
                EPSRectangle(CX(X1), CYY(Y1), CX(X2), CYY(Y2))
            End If
        End If
    End Sub
    Public Overloads Sub DrawRectangle(ByVal Bounds As RectangleF)
        Me.DrawRectangle(Bounds.X, Bounds.Y, Bounds.Right, Bounds.Bottom)
    End Sub

    '四角（角丸）
    Private Sub EPSRoundRect( _
            ByVal X1 As Integer, ByVal Y1 As Integer, _
            ByVal X2 As Integer, ByVal Y2 As Integer, _
            ByVal X3 As Integer, ByVal Y3 As Integer)

        ' Builds the outline from four quarter arcs of a corner ellipse X3 wide and Y3 high, after
        ' ordering the corners so that X1 < X2 and Y1 < Y2. The first arc starts the path with a
        ' moveto; the others use the ArcTo mode, whose lineto draws the straight edge from the end
        ' of the previous arc.
        Dim tmp As Integer
        If X2 < X1 Then
            tmp = X1
            X1 = X2
            X2 = tmp
        End If
        If Y2 < Y1 Then
            tmp = Y1
            Y1 = Y2
            Y2 = tmp
        End If

        ' The corner sizes can arrive negative, because kx or ky is negative for a reversed axis.
        X3 = System.Math.Abs(X3)
        Y3 = System.Math.Abs(Y3)

        'エイリアスされていたら処理しない
        If X3 > X2 - X1 Or Y3 > Y2 - Y1 Then Exit Sub

        '右上
        EPSArc(X2 - X3, Y1, X2, Y1 + Y3, X2 - X3 / 2, Y1, X2, Y1 + Y3 / 2, _
            False, 0)
        '右下
        EPSArc(X2 - X3, Y2 - Y3, X2, Y2, X2, Y2 - Y3 / 2, X2 - X3 / 2, Y2, _
            True, 0)
        '左下
        EPSArc(X1, Y2 - Y3, X1 + X3, Y2, X1 + X3 / 2, Y2, X1, Y2 - Y3 / 2, _
            True, 0)
        '左上
        EPSArc(X1, Y1, X1 + X3, Y1 + Y3, X1, Y1 + Y3 / 2, X1 + X3 / 2, Y1, _
            True, 0)
        PrintLine(fidEPS, "closepath")
        EPSDrawFigure()
    End Sub

    Public Overloads Sub DrawRoundRect( _
            ByVal X1 As Single, ByVal Y1 As Single, _
            ByVal X2 As Single, ByVal Y2 As Single, _
            ByVal X3 As Single, ByVal Y3 As Single)
        If hdcEmf = 0 Then Exit Sub
        ' The corner sizes are lengths, so they are scaled by kx and ky without the offsets that
        ' CX and CY subtract. Example: kx = 40 and X3 = 0.5 give a corner width of 20 pixels.
        RoundRect(hdcEmf, CX(X1), CY(Y1), CX(X2), CY(Y2), kx * X3, ky * Y3)
        If fidEPS Then
            If bPathOpen Then
                RoundRect(hdcPath, CX(X1), CY(Y1), CX(X2), CY(Y2), kx * X3, ky * Y3)
            Else
                EPSRoundRect(CX(X1), CYY(Y1), CX(X2), CYY(Y2), _
                    kx * X3, ky * Y3)
            End If
        End If
    End Sub
    Public Overloads Sub DrawRoundRect(ByVal Bounds As RectangleF, ByVal RoundRadii As SizeF)
        Me.DrawRoundRect(Bounds.X, Bounds.Y, Bounds.Right, Bounds.Bottom, RoundRadii.Width, RoundRadii.Height)
    End Sub

    '楕円
    Public Sub DrawCircle(ByVal X As Single, ByVal Y As Single, _
            ByVal Radius As Single, _
            Optional ByVal ArcStart As Single = 0, _
            Optional ByVal ArcEnd As Single = 0, _
            Optional ByVal Ratio As Single = 1, _
            Optional ByVal bDrawPie As Boolean = False)
        If hdcEmf = 0 Then Exit Sub
        ' Radius is in X units. R is the vertical radius in Y units that spans the same number of
        ' pixels, times Ratio. Example: kx = 40, ky = -20, Radius 1 and Ratio 1 give R = -2, and
        ' both axes span 40 pixels. Equal ArcStart and ArcEnd, such as the default 0 and 0, draw
        ' the full ellipse.
        Dim R As Single = Radius * kx / ky * Ratio
        If ArcStart = ArcEnd Then
            DrawEllipse(X - Radius, Y - R, X + Radius, Y + R)
        Else
            ' Angles are in radians. The end points lie on the ellipse and are handed to DrawArc
            ' or DrawPie as radial points; on screen a positive angle lies above the centre when
            ' kx is positive.
            Dim xr1 As Single = X + Radius * System.Math.Cos(ArcStart)
            Dim yr1 As Single = Y - R * System.Math.Sin(ArcStart)
            Dim xr2 As Single = X + Radius * System.Math.Cos(ArcEnd)
            Dim yr2 As Single = Y - R * System.Math.Sin(ArcEnd)
            If bDrawPie Then
                DrawPie(X - Radius, Y - R, X + Radius, Y + R, _
                    xr1, yr1, xr2, yr2)
            Else
                DrawArc(X - Radius, Y - R, X + Radius, Y + R, _
                    xr1, yr1, xr2, yr2)
            End If
        End If
    End Sub

    '文字列の表示
    Public Overloads Sub DrawText(ByVal X As Single, ByVal Y As Single, ByVal Text As String)
        If hdcEmf = 0 Then Exit Sub
        ' TextOutA needs the byte count from lstrlenA rather than the character count.
        TextOutA(hdcEmf, CX(X), CY(Y), Text, lstrlenA(Text))

        If fidEPS Then
            Dim pText As String     '変換後文字列
            If bPathOpen Then
                'Path出力？
                Dim lfWork(14) As Integer
                ' With a path open, the text outline goes onto hdcPath. A font is rebuilt from the
                ' control Font's LOGFONT (60 bytes, read into 15 Integers), with index 2, the
                ' escapement, set from FontRotation; it is selected for the call and then deleted.
                Dim pFont As Integer = MyBase.Font.ToHfont.ToInt32
                GetObjectA(pFont, &H3C, lfWork(0))
                DeleteObject(pFont)
                lfWork(2) = Int(pFontRotation * 10)

                Dim hL As Integer = CreateFontIndirectA(lfWork(0))
                ' The DC's previous font is selected again before the created font is deleted.
                Dim hO As Integer = SelectObject(hdcPath, hL)
                TextOutA(hdcPath, CX(X), CY(Y), Text, lstrlenA(Text))
                SelectObject(hdcPath, hO)

                DeleteObject(hL)
            Else
                'Path出力中かどうか？
                Dim p As Graphics = Me.CreateGraphics
                ' Outside a path, metrics from a fresh DC of the control supply the ascent and
                ' descent used for the vertical alignment below.
                Dim hdc As Integer = p.GetHdc
                Dim mTM As tagTEXTMETRIC
                GetTextMetricsA(hdc, mTM)
                p.ReleaseHdc()
                p.Dispose()

                ' With TextUseCP the text continues from the current EPS point, so no new path or
                ' moveto is written.
                If pTextUseCP Then

                Else
                    If bEpsPathOpen Then PrintLine(fidEPS, "stroke")

                    PrintLine(fidEPS, "newpath")
                    PrintLine(fidEPS, CX(X) & " " & CYY(Y) & " moveto")
                End If

                If pFontRotation <> 0 Then
                    PrintLine(fidEPS, "gsave")
                    ' rotate turns the user space, so show lays the text along the rotated
                    ' direction from the current point.
                    PrintLine(fidEPS, pFontRotation & " rotate")
                End If

                'アライメント
                Select Case pTextAlign \ 8
                    Case 0
                        PrintLine(fidEPS, "0 " & -(MyBase.Font.SizeInPoints * _
                            kpoint2pixely * ksc * mTM.tmAscent / (mTM.tmHeight - _
                            mTM.tmInternalLeading)) & " rmoveto")
                    Case 1
                        PrintLine(fidEPS, "0 " & MyBase.Font.SizeInPoints * _
                            kpoint2pixely * ksc * mTM.tmDescent / (mTM.tmHeight - _
                            mTM.tmInternalLeading) & " rmoveto")
                    Case 2
                    'ベースラインまでの調整は行わない
                    Case 3
                    'ベースラインまでの調整は行わない
                End Select

                pText = Text

                'エスケープシーケンスの処理
                Dim i As Integer
                i = 1
                Do
                    i = InStr(i, pText, "\")
                    If i = 0 Then Exit Do
                    pText = Strings.Left(pText, i - 1) & "\" & Mid(pText, i)
                    i += 2
                Loop
                i = 1
                Do
                    i = InStr(i, pText, ")")
                    If i = 0 Then Exit Do
                    pText = Strings.Left(pText, i - 1) & "\" & Mid(pText, i)
                    i += 2
                Loop
                i = 1
                Do
                    i = InStr(i, pText, "(")
                    If i = 0 Then Exit Do
                    pText = Strings.Left(pText, i - 1) & "\" & Mid(pText, i)
                    i += 2
                Loop
                i = 1
                Do
                    i = InStr(i, pText, vbTab)
                    If i = 0 Then Exit Do
                    pText = Strings.Left(pText, i - 1) & "\t" & Mid(pText, i + 1)
                    i += 2
                Loop

                ' Mod 8 gives the horizontal part: 0 left, 2 right and 6 centre, the last two
                ' using the procedures defined in the StartDraw header.
                Select Case pTextAlign Mod 8
                    Case 0
                        PrintLine(fidEPS, "(" & pText & ") show")
                    Case 2
                        PrintLine(fidEPS, "(" & pText & ") emfboxshowright")
                    Case 6
                        PrintLine(fidEPS, "(" & pText & ") emfboxshowcenter")
                End Select

                If pFontRotation <> 0 Then
                    PrintLine(fidEPS, "grestore")
                End If

                bEpsPathOpen = False
                bEpsDrawText = True
            End If
        End If
    End Sub
    Public Overloads Sub DrawText(ByVal Point As PointF, ByVal Text As String)
        Me.DrawText(Point.X, Point.Y, Text)
    End Sub

#Region "マーカー"
    'マーカーの出力
    Public Overloads Sub DrawMarker(ByVal X As Single, ByVal Y As Single, ByVal SizeX As Single, _
            ByVal nType As MarkerConstants)
        ' SizeX is the half-size in X units, and SizeY converts it to the Y units that span the
        ' same pixels, so markers keep their shape under unequal scales. Closed shapes go through
        ' DrawEllipse, DrawRectangle or DrawMarkerPolygon and are filled with the current brush;
        ' crosses use DrawMoveTo and DrawLineTo and join the current EPS path.
        Dim pkx(3) As Single        '折れ線、多角形用
        Dim pky(3) As Single        '折れ線、多角形用

        If hdcEmf = 0 Then Exit Sub
        Dim SizeY As Single = SizeX * kx / ky
        'マーカー
        Select Case nType
            Case MarkerConstants.Circle
                DrawEllipse(X - SizeX, Y - SizeY, X + SizeX, Y + SizeY)
            Case MarkerConstants.Square
                DrawRectangle(X - SizeX, Y - SizeY, X + SizeX, Y + SizeY)
            Case MarkerConstants.TriangleUp, MarkerConstants.TriangleDown
                ' The triangle is equilateral in pixels with its centroid on the point: the base
                ' lies SizeY / √3 to one side and the apex 2 × SizeY / √3 to the other. r = 1 puts
                ' the apex at the smaller Y, which is up on screen when ky is positive.
                Dim r As Single
                If nType = MarkerConstants.TriangleUp Then r = 1 Else r = -1
                pkx(0) = X - SizeX
                pky(0) = Y + r * SizeY / System.Math.Sqrt(3)
                pkx(1) = X + SizeX
                pky(1) = pky(0)
                pkx(2) = X
                pky(2) = Y - r * SizeY * 2 / System.Math.Sqrt(3)
                DrawMarkerPolygon(pkx, pky, 3)
            Case MarkerConstants.Diamond
                pkx(0) = X
                pky(0) = Y - SizeY
                pkx(1) = X - SizeX
                pky(1) = Y
                pkx(2) = X
                pky(2) = Y + SizeY
                pkx(3) = X + SizeX
                pky(3) = Y
                DrawMarkerPolygon(pkx, pky, 4)
            Case MarkerConstants.Cross
                DrawMoveTo(X - SizeX, Y)
                DrawLineTo(X + SizeX, Y)
                DrawMoveTo(X, Y - SizeY)
                DrawLineTo(X, Y + SizeY)
            Case MarkerConstants.DiagonalCross
                DrawMoveTo(X - SizeX, Y - SizeY)
                DrawLineTo(X + SizeX, Y + SizeY)
                DrawMoveTo(X - SizeX, Y + SizeY)
                DrawLineTo(X + SizeX, Y - SizeY)
        End Select
    End Sub
    Public Overloads Sub DrawMarker(ByVal Point As PointF, ByVal SizeX As Single, ByVal nType As MarkerConstants)
        DrawMarker(Point.X, Point.Y, SizeX, nType)
    End Sub

    'マーカー（分布図モード）
    Public Sub DrawMarkers(ByVal SizeX As Single, ByVal nType As MarkerConstants)
        ' A Static local in an instance method is kept per instance, so the empty-data message
        ' appears at most once per control; later calls with no data draw nothing.
        Static fOnce As Boolean = False
        If dn = 0 AndAlso fOnce = False Then
            fOnce = True
            MsgBox("マーカーを表示するデータ点がありません。" & vbCrLf & "DataClearプロパティがTrueになっていると、DrawPolygonメソッドを実行した時点でデータはクリアされます。", vbInformation, Nothing)
            Exit Sub
        End If

        Dim i As Integer
        For i = 0 To dn - 1
            DrawMarker(dx(i), dy(i), SizeX, nType)
        Next
    End Sub

#End Region

    '楕円
    Public Overloads Sub DrawEllipse( _
            ByVal X1 As Single, ByVal Y1 As Single, _
            ByVal X2 As Single, ByVal Y2 As Single)
        If hdcEmf = 0 Then Exit Sub
        ' GDI treats the rectangle as the ellipse's bounding box; for EPS, EPSEllipse turns it
        ' into eight Bézier segments.
        Ellipse(hdcEmf, CX(X1), CY(Y1), CX(X2), CY(Y2))
        If fidEPS Then
            If bPathOpen Then
                Ellipse(hdcPath, CX(X1), CY(Y1), CX(X2), CY(Y2))
            Else
                EPSEllipse(CX(X1), CYY(Y1), CX(X2), CYY(Y2))
            End If
        End If
    End Sub
    Public Overloads Sub DrawEllipse(ByVal Bounds As RectangleF)
        Me.DrawEllipse(Bounds.X, Bounds.Y, Bounds.Right, Bounds.Bottom)
    End Sub

    '円弧
    Public Overloads Sub DrawArc( _
            ByVal X1 As Single, ByVal Y1 As Single, _
            ByVal X2 As Single, ByVal Y2 As Single, _
            ByVal XR1 As Single, ByVal YR1 As Single, _
            ByVal XR2 As Single, ByVal YR2 As Single)
        ' XR1, YR1 and XR2, YR2 only give directions from the centre: the arc runs from the first
        ' radial to the second on the ellipse. EPSArc mode 0 leaves the arc in the open EPS path
        ' for a later stroke.
        If hdcEmf = 0 Then Exit Sub
        Arc(hdcEmf, CX(X1), CY(Y1), CX(X2), CY(Y2), _
                CX(XR1), CY(YR1), CX(XR2), CY(YR2))
        If fidEPS Then
            If bPathOpen Then
                Arc(hdcPath, CX(X1), CY(Y1), CX(X2), CY(Y2), _
                    CX(XR1), CY(YR1), CX(XR2), CY(YR2))
            Else
                EPSArc(CX(X1), CYY(Y1), CX(X2), CYY(Y2), _
                    CX(XR1), CYY(YR1), CX(XR2), CYY(YR2), False, 0)
            End If
        End If
    End Sub
    Public Overloads Sub DrawArc(ByVal Bounds As RectangleF, ByVal StartPoint As PointF, ByVal EndPoint As PointF)
        Me.DrawArc(Bounds.X, Bounds.Y, Bounds.Right, Bounds.Bottom, _
                StartPoint.X, StartPoint.Y, EndPoint.X, EndPoint.Y)
    End Sub

    '弦
    Public Overloads Sub DrawChord( _
            ByVal X1 As Single, ByVal Y1 As Single, _
            ByVal X2 As Single, ByVal Y2 As Single, _
            ByVal XR1 As Single, ByVal YR1 As Single, _
            ByVal XR2 As Single, ByVal YR2 As Single)
        ' Like DrawArc, but the ends are joined by a straight line and the figure is filled;
        ' EPSArc mode 1 closes the path, then fills and strokes it.
        If hdcEmf = 0 Then Exit Sub
        Chord(hdcEmf, CX(X1), CY(Y1), CX(X2), CY(Y2), CX(XR1), CY(YR1), _
                CX(XR2), CY(YR2))
        If fidEPS Then
            If bPathOpen Then
                Chord(hdcPath, CX(X1), CY(Y1), CX(X2), CY(Y2), CX(XR1), CY(YR1), _
                        CX(XR2), CY(YR2))
            Else
                EPSArc(CX(X1), CYY(Y1), CX(X2), CYY(Y2), _
                    CX(XR1), CYY(YR1), CX(XR2), CYY(YR2), False, 1)
            End If
        End If
    End Sub
    Public Overloads Sub DrawChord(ByVal Bounds As RectangleF, ByVal StartPoint As PointF, ByVal EndPoint As PointF)
        Me.DrawChord(Bounds.X, Bounds.Y, Bounds.Right, Bounds.Bottom, _
                StartPoint.X, StartPoint.Y, EndPoint.X, EndPoint.Y)
    End Sub

    '円弧（ArcTo）
    Public Overloads Sub DrawArcTo( _
            ByVal X1 As Single, ByVal Y1 As Single, _
            ByVal X2 As Single, ByVal Y2 As Single, _
            ByVal XR1 As Single, ByVal YR1 As Single, _
            ByVal XR2 As Single, ByVal YR2 As Single)
        ' ArcTo first draws a line from the current position to the start of the arc and leaves
        ' the current position at its end; EPSArc with bArcTo uses lineto instead of moveto to
        ' match.
        If hdcEmf = 0 Then Exit Sub
        ArcTo(hdcEmf, CX(X1), CY(Y1), CX(X2), CY(Y2), CX(XR1), CY(YR1), _
                CX(XR2), CY(YR2))
        If fidEPS Then
            If bPathOpen Then
                ArcTo(hdcPath, CX(X1), CY(Y1), CX(X2), CY(Y2), CX(XR1), CY(YR1), _
                        CX(XR2), CY(YR2))
            Else
                EPSArc(CX(X1), CYY(Y1), CX(X2), CYY(Y2), CX(XR1), CYY(YR1), _
                        CX(XR2), CYY(YR2), True, 0)
            End If
        End If
    End Sub
    Public Overloads Sub DrawArcTo(ByVal Bounds As RectangleF, ByVal StartPoint As PointF, ByVal EndPoint As PointF)
        Me.DrawArcTo(Bounds.X, Bounds.Y, Bounds.Right, Bounds.Bottom, _
                StartPoint.X, StartPoint.Y, EndPoint.X, EndPoint.Y)
    End Sub

    '扇形
    Public Overloads Sub DrawPie( _
            ByVal X1 As Single, ByVal Y1 As Single, _
            ByVal X2 As Single, ByVal Y2 As Single, _
            ByVal XR1 As Single, ByVal YR1 As Single, _
            ByVal XR2 As Single, ByVal YR2 As Single)
        ' The ends are joined to the centre and the wedge is filled; EPSArc mode 2 adds a lineto
        ' to the centre before closing.
        If hdcEmf = 0 Then Exit Sub
        Pie(hdcEmf, CX(X1), CY(Y1), CX(X2), CY(Y2), CX(XR1), CY(YR1), _
                CX(XR2), CY(YR2))
        If fidEPS Then
            If bPathOpen Then
                Pie(hdcPath, CX(X1), CY(Y1), CX(X2), CY(Y2), CX(XR1), CY(YR1), _
                        CX(XR2), CY(YR2))
            Else
                EPSArc(CX(X1), CYY(Y1), CX(X2), CYY(Y2), CX(XR1), CYY(YR1), _
                        CX(XR2), CYY(YR2), False, 2)
            End If
        End If
    End Sub
    Public Overloads Sub DrawPie(ByVal Bounds As RectangleF, ByVal StartPoint As PointF, ByVal EndPoint As PointF)
        Me.DrawPie(Bounds.X, Bounds.Y, Bounds.Right, Bounds.Bottom, _
                StartPoint.X, StartPoint.Y, EndPoint.X, EndPoint.Y)
    End Sub

    '折れ線
    Public Sub DrawPolyline()
        ' Needs at least one point and raises error 5 otherwise, even with no recording open. The
        ' points go into a dn × 2 array, whose rows are contiguous, so pt(0, 0) passed ByRef reads
        ' as dn POINT structures.
        If dn < 1 Then Err.Raise(5)
        If hdcEmf = 0 Then Exit Sub
        Dim pt(dn - 1, 1) As Integer
        Dim i As Integer
        For i = 0 To dn - 1
            pt(i, 0) = CX(dx(i))
            pt(i, 1) = CY(dy(i))
        Next
        Polyline(hdcEmf, pt(0, 0), dn)
        If fidEPS Then
            If bPathOpen Then
                Polyline(hdcPath, pt(0, 0), dn)
            Else
                If bEpsPathOpen = False Then
                    'パスが閉じている
                    PrintLine(fidEPS, "newpath")
                    bEpsPathOpen = True
                End If
                PrintLine(fidEPS, CX(dx(0)) & " " & CYY(dy(0)) & " moveto")
                For i = 1 To dn - 1
                    PrintLine(fidEPS, CX(dx(i)) & " " & CYY(dy(i)) & " lineto")
                Next
            End If
        End If
        If pDataClear Then ClearData()
    End Sub

    '折れ線（線が座標開始点からつながっているように描画）
    Public Sub DrawPolylineTo()
        ' Draws from the GDI current position through each point; with no EPS path open, the EPS
        ' side starts at the world origin because it does not track that position.
        If dn < 1 Then Err.Raise(5)
        If hdcEmf = 0 Then Exit Sub
        Dim pt(dn - 1, 1) As Integer
        Dim i As Integer
        For i = 0 To dn - 1
            pt(i, 0) = CX(dx(i))
            pt(i, 1) = CY(dy(i))
        Next
        PolylineTo(hdcEmf, pt(0, 0), dn)
        If fidEPS Then
            If bPathOpen Then
                PolylineTo(hdcPath, pt(0, 0), dn)
            Else
                If bEpsPathOpen = False Then
                    'パスが閉じている
                    PrintLine(fidEPS, "newpath")
                    PrintLine(fidEPS, CX(0) & " " & CYY(0) & " moveto")
                    bEpsPathOpen = True
                End If
                For i = 0 To dn - 1
                    PrintLine(fidEPS, CX(dx(i)) & " " & CYY(dy(i)) & " lineto")
                Next
            End If
        End If
        If pDataClear Then ClearData()
    End Sub

    'ベジェスプライン曲線
    Public Sub DrawPolyBezier()
        ' A Bézier run needs 3n + 1 points: one start point and three per curve. Example: 7 points
        ' give two curves, while 6 raise error 5. The EPS loop writes one curveto for each triplet
        ' from index 1.
        If dn Mod 3 <> 1 Then Err.Raise(5)
        If hdcEmf = 0 Then Exit Sub
        Dim pt(dn - 1, 1) As Integer
        Dim i As Integer
        For i = 0 To dn - 1
            pt(i, 0) = CX(dx(i))
            pt(i, 1) = CY(dy(i))
        Next
        PolyBezier(hdcEmf, pt(0, 0), dn)
        If fidEPS Then
            If bPathOpen Then
                PolyBezier(hdcPath, pt(0, 0), dn)
            Else
                If bEpsPathOpen = False Then
                    'パスが閉じている
                    PrintLine(fidEPS, "newpath")
                    bEpsPathOpen = True
                End If
                PrintLine(fidEPS, CX(dx(0)) & " " & CYY(dy(0)) & " moveto")
                For i = 1 To dn - 1 Step 3
                    PrintLine(fidEPS, CX(dx(i)) & " " & CYY(dy(i)) & " " & _
                            CX(dx(i + 1)) & " " & CYY(dy(i + 1)) & " " & _
                            CX(dx(i + 2)) & " " & CYY(dy(i + 2)) & " curveto")
                Next
            End If
        End If
        If pDataClear Then ClearData()
    End Sub

    'ベジェスプライン曲線
    Public Sub DrawPolyBezierTo()
        ' Starts at the current position, so the points come in triplets, one curve each.
        If dn Mod 3 <> 0 Then Err.Raise(5)
        If hdcEmf = 0 Then Exit Sub
        Dim pt(dn - 1, 1) As Integer
        Dim i As Integer
        For i = 0 To dn - 1
            pt(i, 0) = CX(dx(i))
            pt(i, 1) = CY(dy(i))
        Next
        PolyBezierTo(hdcEmf, pt(0, 0), dn)
        If fidEPS Then
            If bPathOpen Then
                PolyBezierTo(hdcPath, pt(0, 0), dn)
            Else
                If bEpsPathOpen = False Then
                    'パスが閉じている
                    PrintLine(fidEPS, "newpath")
                    PrintLine(fidEPS, CX(0) & " " & CYY(0) & " moveto")
                    bEpsPathOpen = True
                End If
                For i = 0 To dn - 1 Step 3
                    PrintLine(fidEPS, CX(dx(i)) & " " & CYY(dy(i)) & " " & _
                            CX(dx(i + 1)) & " " & CYY(dy(i + 1)) & " " & _
                            CX(dx(i + 2)) & " " & CYY(dy(i + 2)) & " curveto")
                Next
            End If
        End If
        If pDataClear Then ClearData()
    End Sub

    '多角形
    Public Sub DrawPolygon()
        ' At least two points are required. GDI closes and fills the polygon; the EPS branch
        ' strokes any pending path first, then closes this one and fills and strokes it in
        ' EPSDrawFigure.
        If dn < 2 Then Err.Raise(5)
        If hdcEmf = 0 Then Exit Sub
        Dim pt(dn - 1, 1) As Integer
        Dim i As Integer
        For i = 0 To dn - 1
            pt(i, 0) = CX(dx(i))
            pt(i, 1) = CY(dy(i))
        Next
        Polygon(hdcEmf, pt(0, 0), dn)
        If fidEPS Then
            If bPathOpen Then
                Polygon(hdcPath, pt(0, 0), dn)
            Else
                If bEpsPathOpen Then PrintLine(fidEPS, "stroke")
                PrintLine(fidEPS, "newpath")
                PrintLine(fidEPS, CX(dx(0)) & " " & CYY(dy(0)) & " moveto")
                For i = 1 To dn - 1
                    PrintLine(fidEPS, CX(dx(i)) & " " & CYY(dy(i)) & " lineto")
                Next
                PrintLine(fidEPS, "closepath")
                EPSDrawFigure()
            End If
        End If

        If pDataClear Then ClearData()
    End Sub
    Private Sub DrawMarkerPolygon(ByRef mkx() As Single, ByRef mky() As Single, ByVal mkn As Integer)
        ' Same as DrawPolygon but with the caller's arrays, so the dx and dy buffer and DataClear
        ' are left alone.
        If mkn < 2 Then Exit Sub
        If hdcEmf = 0 Then Exit Sub
        Dim pt(mkn - 1, 1) As Integer
        Dim i As Integer
        For i = 0 To mkn - 1
            pt(i, 0) = CX(mkx(i))
            pt(i, 1) = CY(mky(i))
        Next
        Polygon(hdcEmf, pt(0, 0), mkn)
        If fidEPS Then
            If bPathOpen Then
                Polygon(hdcPath, pt(0, 0), mkn)
            Else
                If bEpsPathOpen Then PrintLine(fidEPS, "stroke")
                PrintLine(fidEPS, "newpath")
                PrintLine(fidEPS, CX(mkx(0)) & " " & CYY(mky(0)) & " moveto")
                For i = 1 To mkn - 1
                    PrintLine(fidEPS, CX(mkx(i)) & " " & CYY(mky(i)) & " lineto")
                Next
                PrintLine(fidEPS, "closepath")
                EPSDrawFigure()
            End If
        End If
    End Sub

#End Region

#Region "座標変換"
    'メタファイルの座標をピクセルに
    Private Function CX(ByVal X As Single) As Integer
        ' Assigning the Single product to Integer rounds to the nearest whole pixel, with halves
        ' going to even. Example: kx = 40, zx = 0 and X = 2.5 give 100.
        CX = kx * (X - zx)
    End Function
    Private Function CY(ByVal Y As Single) As Integer
        ' Metafile Y is measured from zy and grows downward when ky is positive.
        CY = ky * (Y - zy)
    End Function
    Private Function CYY(ByVal Y As Single) As Integer
        ' Measured from zyy instead, so Y2 maps to 0 and Y1 to ky × (Y2 - Y1). Example: with zy =
        ' 0, zyy = 5 and ky = 40, CYY(5) = 0 and CYY(0) = 200, the reverse of CY, so the picture
        ' keeps its orientation on the y-up EPS page.
        CYY = ky * (zyy - Y)
    End Function

    'Penオブジェクトを更新する
    Private Sub UpdatePen()
        ' The EPS state is written before the GDI pen changes. For a geometric pen, p is a
        ' LOGBRUSH (style 0, colour, hatch 0) and the pen style adds &H10000 to the join, cap and
        ' dash parts; otherwise CreatePen makes a cosmetic pen. The new pen is selected before the
        ' old one is deleted, because a GDI object should not be deleted while it is selected.
        If hdcEmf = 0 Then Exit Sub
        If fidEPS Then EPSUpdatePen()
        Dim hPen As Integer
        If pGeometricPen Then
            If pMiterLimit <> 10 Then SetMiterLimit(hdcEmf, pMiterLimit, 0)
            Dim p(2) As Integer
            p(1) = CRGB(pForeColor)
            hPen = ExtCreatePen(&H10000 + &H1000 * pJoin + &H100 * pEndCap + pDrawStyle, _
                pDrawWidth, p(0), 0, 0)
        Else
            hPen = CreatePen(pDrawStyle, pDrawWidth, CRGB(pForeColor))
        End If
        SelectObject(hdcEmf, hPen)
        If hPenOrg Then DeleteObject(hPenOrg)
        hPenOrg = hPen

        'テキストの色を初期状態に戻す
        SetTextColor(hdcEmf, CRGB(pForeColor))
    End Sub
    Private Sub RestorePen()
        If hdcEmf = 0 Then Exit Sub
        ' Selecting a stock pen first frees the created pen while the DC still holds a valid pen.
        SelectObject(hdcEmf, GetStockObject(7))
        If hPenOrg Then DeleteObject(hPenOrg)
        hPenOrg = 0
    End Sub

    Private Function CRGB(ByVal Color As Color) As Integer
        ' Builds a GDI colour value of the form 0x00BBGGRR and drops alpha. Example: R 255, G 128,
        ' B 0 give 128 × &H100 + 255 = 33023.
        Return &H10000 * Color.B + &H100 * Color.G + Color.R
    End Function

    'Brushオブジェクトを更新する
    Private Sub UpdateBrush()
        If hdcEmf = 0 Then Exit Sub
        Dim hBrush As Integer
        ' A fill bitmap overrides every fill style except Transparent. The temporary GDI bitmap
        ' from GetHbitmap is deleted once the pattern brush has been made.
        If Not (pFSBitmap Is Nothing) AndAlso pFillStyle <> FillStyleConstants.Transparent Then
            Dim hBmp As Integer = pFSBitmap.GetHbitmap
            hBrush = CreatePatternBrush(hBmp)
            DeleteObject(hBmp)
        End If
        ' With no bitmap, or when the pattern brush failed, the fill style chooses the brush.
        If hBrush = 0 Then
            If pFillStyle = FillStyleConstants.Solid Then
                hBrush = CreateSolidBrush(CRGB(pFillColor))
            ElseIf pFillStyle = FillStyleConstants.Transparent Then
                hBrush = GetStockObject(5)
            Else
                hBrush = CreateHatchBrush(pFillStyle - 2, CRGB(pFillColor))
            End If
        End If

        ' If brush creation fails, the previous brush stays selected and is kept.
        If hBrush = 0 Then Exit Sub
        SelectObject(hdcEmf, hBrush)

        If hBrushOrg Then DeleteObject(hBrushOrg)
        hBrushOrg = hBrush
    End Sub
    Private Sub RestoreBrush()
        If hdcEmf = 0 Then Exit Sub
        SelectObject(hdcEmf, GetStockObject(5))
        If hBrushOrg Then DeleteObject(hBrushOrg)
        hBrushOrg = 0
    End Sub

    'Fontオブジェクトを更新する
    Private Sub UpdateFont()
        If hdcEmf = 0 Then Exit Sub
        'LOGFONTの数値をFontオブジェクトから抽出する方法
        '一度CreateFontIndirectAで作成し、その後、GetObjectAを使い取得する。
        '結果、変換後の文字高さなどに関する値はフォントEMサイズ（ポイント）の整数倍に
        'なっている。
        Dim plf As Integer
        Dim lfHFont As Integer
        Dim LF(14) As Integer     'LOGFONT

        If fidEPS Then EPSUpdateFont()
        ' ToHfont makes a GDI font from the managed Font. GetObjectA copies its LOGFONT so the
        ' escapement can be changed before a new font is created from it; the GDI font is then
        ' deleted.
        plf = MyBase.Font.ToHfont.ToInt32
        GetObjectA(plf, &H3C, LF(0))
        DeleteObject(plf)
        ' The escapement is in tenths of a degree, so 33.5° becomes 335.
        LF(2) = Int(pFontRotation * 10)

        lfHFont = CreateFontIndirectA(LF(0))
        SelectObject(hdcEmf, lfHFont)
        If hFontOrg Then DeleteObject(hFontOrg)
        hFontOrg = lfHFont
    End Sub
    Private Sub RestoreFont()
        If hdcEmf = 0 Then Exit Sub
        SelectObject(hdcEmf, GetStockObject(17))
        If hFontOrg Then DeleteObject(hFontOrg)
        hFontOrg = 0
    End Sub

    '文字列描画の際の背景色の透過指定
    Private Sub UpdateTransparent()
        If hdcEmf = 0 Then Exit Sub
        If pFontTransparent Then
            SetBkMode(hdcEmf, 1)    '透過
        Else
            SetBkMode(hdcEmf, 2)    '不透過
        End If
    End Sub

    '多角形の描画モード
    Private Sub UpdatePolyFillMode()
        If hdcEmf = 0 Then Exit Sub
        If pPolyFillWinding Then
            SetPolyFillMode(hdcEmf, 2)  'Winding
        Else
            SetPolyFillMode(hdcEmf, 1)  'Alternate
        End If
    End Sub

    '背景色
    Private Sub UpdateBackColor()
        If hdcEmf = 0 Then Exit Sub
        ' The background colour shows in the gaps of hatch brushes and behind opaque text.
        If pFillBackColor = Nothing Then
            SetBkColor(hdcEmf, CRGB(MyBase.BackColor))
        Else
            SetBkColor(hdcEmf, CRGB(pFillBackColor))
        End If
    End Sub

    '描画モード
    Private Sub UpdateDrawMode()
        If hdcEmf = 0 Then Exit Sub
        SetROP2(hdcEmf, pDrawMode)
    End Sub

#End Region

#Region "データの操作"
    'データのクリア
    Public Sub ClearData()
        ' Setting the arrays to Nothing with dn = 0 works with AddData, which allocates whenever
        ' dn is a multiple of 100.
        dx = Nothing
        dy = Nothing
        dn = 0
    End Sub

    'データの追加
    Public Overloads Sub AddData(ByVal ParamArray DataXY() As Single)
        ' Takes values as X, Y pairs. The loop runs while i < UBound, so an odd last value is
        ' dropped: AddData(1, 2, 3, 4, 5) adds (1, 2) and (3, 4). Capacity grows by 100 whenever
        ' dn reaches a multiple of 100, which relies on the buffer length being a multiple of 100.
        Dim i As Integer = 0
        Dim i2 As Integer = UBound(DataXY)
        Do While i < i2
            If dn Mod 100 = 0 Then
                ReDim Preserve dx(dn + 99)
                ReDim Preserve dy(dn + 99)
            End If
            dx(dn) = DataXY(i)
            dy(dn) = DataXY(i + 1)
            dn += 1
            i += 2
        Loop
    End Sub
    Public Overloads Sub AddData(ByVal ParamArray DataPoints() As PointF)
        ' Same growth rule as the Single overload, with one point per element.
        For i As Integer = 0 To UBound(DataPoints)
            If dn Mod 100 = 0 Then
                ReDim Preserve dx(dn + 99)
                ReDim Preserve dy(dn + 99)
            End If
            dx(dn) = DataPoints(i).X
            dy(dn) = DataPoints(i).Y
            dn += 1
        Next
    End Sub

    'データの挿入
    Public Overloads Sub InsertData(ByVal Index As Integer, ByVal X As Single, ByVal Y As Single)
        ' Only indexes of existing points are accepted, so a point cannot be appended here, and an
        ' out-of-range call does nothing. The buffer grows first if it is full, then the entries
        ' from Index upward move up one place. Example: dn = 3 and Index = 1 copy entry 2 to 3 and
        ' entry 1 to 2, then write index 1.
        If 0 <= Index And Index < dn Then
            If dn Mod 100 = 0 Then
                ReDim Preserve dx(dn + 99)
                ReDim Preserve dy(dn + 99)
            End If
            For i As Integer = dn To Index + 1 Step -1
                dx(i) = dx(i - 1)
                dy(i) = dy(i - 1)
            Next
            dx(Index) = X
            dy(Index) = Y
            dn += 1
        End If
    End Sub
    Public Overloads Sub InsertData(ByVal Index As Integer, ByVal DataPoint As PointF)
        Me.InsertData(Index, DataPoint.X, DataPoint.Y)
    End Sub

    'データの削除
    Public Sub RemoveData(ByVal Index As Integer)
        ' Shifts the later points down by one; the buffer keeps its size.
        If 0 <= Index And Index < dn Then
            If dn >= 2 Then
                For i As Integer = Index To dn - 2
                    dx(i) = dx(i + 1)
                    dy(i) = dy(i + 1)
                Next
            End If
            dn -= 1
        End If
    End Sub

    'データの一括設定
    Public Sub SetData(ByVal DataPoints() As PointF)
        ' Replaces all points and sizes the buffer to the next multiple of 100, which keeps
        ' AddData's growth rule valid. Example: 150 points give lim = 149 and lim2 = 99 + 100 =
        ' 199, so 200 elements; 100 points give exactly 99. An empty array gives lim = -1 and an
        ' empty buffer.
        Dim lim As Integer = UBound(DataPoints)
        Dim lim2 As Integer = 100 * System.Math.Floor(lim / 100) - 1
        If lim2 < lim Then lim2 += 100
        ReDim dx(lim2)
        ReDim dy(lim2)
        For i As Integer = 0 To lim
            dx(i) = DataPoints(i).X
            dy(i) = DataPoints(i).Y
        Next
        dn = lim + 1
    End Sub

#End Region

#Region "内部イベント"

    Private Sub EmfBox_FontChanged(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.FontChanged
        ' Font, FontName, FontSize and the style properties all end up here, so a change during a
        ' recording affects later text.
        UpdateFont()
    End Sub

    Private Sub EmfBox_Paint(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        ' Plays the finished drawing over the whole client area, whatever ScaleFactor it was made
        ' with.
        Dim r(3) As Integer
        If hEmf <> 0 Then
            With MyBase.ClientSize
                r(2) = .Width
                r(3) = .Height
            End With
            PlayEnhMetaFile(eventArgs.Graphics.GetHdc, hEmf, r(0))
            eventArgs.Graphics.ReleaseHdc()
        End If
    End Sub

    Private Sub UserControl_Terminate()
        If hdcEmf <> 0 Then hEmf = CloseEnhMetaFile(hdcEmf)
        If hEmf <> 0 Then DeleteEnhMetaFile(hEmf)
    End Sub

#End Region

#Region "未公開メソッド"

    'EMRについていえば２つ以上のレコードを作成し、それらを「まとめる」手段の提供、という意味
    'のようです。なお、間にレコードを挟んでも問題ないようです。（GdiCommentのコメントを追加すれば良
    'さそう）
    Public Sub BeginGroup()
        ' Writes a begin-group comment record of seven Integers, 28 bytes: the signature, the
        ' type, the bounds copied from rcEmf and a zero description length. Records drawn before
        ' EndGroup belong to the group.
        Dim c(6) As Integer
        If hdcEmf = 0 Then Exit Sub
        c(0) = &H43494447                       'dwSignature
        c(1) = &H2                              '&H2=BeginGroup,&H3=EndGroup
        c(2) = rcEmf(0)                         'rclBounds
        c(3) = rcEmf(1)                         'rclBounds
        c(4) = rcEmf(2)                         'rclBounds
        c(5) = rcEmf(3)                         'rclBounds
        c(6) = 0                                'nDescription
        GdiComment(hdcEmf, &H1C, c(0))
    End Sub

    ''' <summary>
    ''' The matching end-group record holds only the signature and the type, 8 bytes.
    ''' </summary>
    Public Sub EndGroup()
        Dim c(1) As Integer
        If hdcEmf = 0 Then Exit Sub
        c(0) = &H43494447                       'dwSignature
        c(1) = &H3                              '&H2=BeginGroup,&H3=EndGroup
        GdiComment(hdcEmf, &H8, c(0))
    End Sub

    '座標変換関数：ピクセル数からの単位変換
    Public Function PixelsToX(ByVal nPixels As Integer) As Single
        ' Turns a control pixel count into X units: metafile pixels are control pixels times ksc,
        ' divided by kx. Example: ksc 2 and kx 40 make 40 pixels equal 2 units. Returns 0 before
        ' any scale is set.
        If kx Then PixelsToX = ksc * nPixels / kx
    End Function
    Public Function TextWidth( _
            ByVal sText As String) As Single
        ' Measures on hdcPath with a font rebuilt from the control font, so it needs an open
        ' drawing. The size comes back in control pixels and PixelsToX converts it.
        Dim plf As Integer
        Dim lfHFont As Integer
        Dim lfOrg As Integer
        Dim LF(14) As Integer     'LOGFONT
        Dim Size(1) As Integer

        plf = MyBase.Font.ToHfont.ToInt32
        GetObjectA(plf, &H3C, LF(0))
        DeleteObject(plf)
        LF(2) = Int(pFontRotation * 10)
        lfHFont = CreateFontIndirectA(LF(0))
        lfOrg = SelectObject(hdcPath, lfHFont)
        GetTextExtentPoint32A(hdcPath, sText, lstrlenA(sText), Size(0))
        ' Selecting the original font back returns the font created above, which is deleted in the
        ' same step.
        DeleteObject(SelectObject(hdcPath, lfOrg))
        TextWidth = PixelsToX(Size(0))
    End Function
    Public Function TextHeight( _
            ByVal sText As String) As Single
        ' Same measurement as TextWidth, but uses the height part, converted with PixelsToY.
        Dim plf As Integer
        Dim lfHFont As Integer
        Dim lfOrg As Integer
        Dim LF(14) As Integer     'LOGFONT
        Dim Size(1) As Integer

        plf = MyBase.Font.ToHfont.ToInt32
        GetObjectA(plf, &H3C, LF(0))
        DeleteObject(plf)
        LF(2) = Int(pFontRotation * 10)
        lfHFont = CreateFontIndirectA(LF(0))
        lfOrg = SelectObject(hdcPath, lfHFont)
        GetTextExtentPoint32A(hdcPath, sText, lstrlenA(sText), Size(0))
        DeleteObject(SelectObject(hdcPath, lfOrg))
        TextHeight = PixelsToY(Size(1))
    End Function
    Public Function PixelsToY(ByVal nPixels As Integer) As Single
        If ky Then PixelsToY = ksc * nPixels / ky
    End Function
    '座標変換関数：単位変換からピクセル数へ
    Public Function PixelsFromX(ByVal X As Single) As Integer
        ' Inverse of PixelsToX. Example: kx 40 and ksc 2 turn 2 units into 40 pixels.
        If ksc Then PixelsFromX = X * kx / ksc
    End Function
    Public Function PixelsFromY(ByVal Y As Single) As Integer
        If ksc Then PixelsFromY = Y * ky / ksc
    End Function

    'アイソトロープ
    Public Function IsotropicX(ByVal Y As Single) As Single
        ' Returns the X length that spans the same pixels as Y units of height. Example: with kx
        ' 40 and ky 20, 2 Y units are 40 pixels, which is 1 X unit. The sign follows kx and ky, so
        ' axes pointing opposite ways give a negative result.
        If kx Then IsotropicX = Y / kx * ky
    End Function
    Public Function IsotropicY(ByVal X As Single) As Single
        If ky Then IsotropicY = X / ky * kx
    End Function

    '文字列の配置を更新する
    Private Sub UpdateTextAlign()
        ' Adding 1 sets the flag that updates the current position. hdcPath gets the same
        ' alignment so that text outlines built for EPS match the metafile.
        If hdcEmf = 0 Then Exit Sub
        If pTextUseCP Then
            SetTextAlign(hdcEmf, pTextAlign + 1)
        Else
            SetTextAlign(hdcEmf, pTextAlign)
        End If
        If pTextUseCP Then
            SetTextAlign(hdcPath, pTextAlign + 1)
        Else
            SetTextAlign(hdcPath, pTextAlign)
        End If
    End Sub

    '描画先にキャンバスのHDCを使う
    Public Function hdc() As Integer
        ' Exposes the recording DC for the caller's own GDI calls. It is 0 outside a recording,
        ' and drawing done through it is not mirrored to EPS.
        Return hdcEmf
    End Function

#End Region

#Region "フィギュア機能"

    Public Sub BeginPath()
        ' Opens a GDI path on the recording DC. With EPS active it also opens one on hdcPath and
        ' sets bPathOpen, so the drawing methods put their shapes there instead of writing
        ' PostScript.
        If hdcEmf = 0 Then Exit Sub
        mBeginPath(hdcEmf)
        If fidEPS Then
            mBeginPath(hdcPath)
            bPathOpen = True
        End If
    End Sub
    Public Sub EndPath()
        ' EndPath must come before StrokePath, FillPath, StrokeAndFillPath or SelectClipPath,
        ' which use the closed path.
        If hdcEmf = 0 Then Exit Sub
        mEndPath(hdcEmf)
        If fidEPS Then
            mEndPath(hdcPath)
            bPathOpen = False
        End If
    End Sub
    '線のストローク
    Public Sub StrokePath()
        ' The number passed to EPSStrokePath is a bit set: 1 stroke, 2 fill, 4 clip;
        ' StrokeAndFillPath passes 3.
        If hdcEmf = 0 Then Exit Sub
        mStrokePath(hdcEmf)
        If fidEPS Then EPSStrokePath(1, RegionConstants.RegionReset)
    End Sub
    Public Sub StrokeAndFillPath()
        If hdcEmf = 0 Then Exit Sub
        mStrokeAndFillPath(hdcEmf)
        If fidEPS Then EPSStrokePath(3, RegionConstants.RegionReset)
    End Sub
    '塗りつぶし
    Public Sub FillPath()
        If hdcEmf = 0 Then Exit Sub
        mFillPath(hdcEmf)
        If fidEPS Then EPSStrokePath(2, RegionConstants.RegionReset)
    End Sub

    Public Sub CloseFigure()
        If hdcEmf = 0 Then Exit Sub
        ' CloseFigure and FlattenPath are applied to hdcPath too, so the EPS copy of the path gets
        ' the same closing segment or flattened lines.
        mCloseFigure(hdcEmf)
        If fidEPS Then mCloseFigure(hdcPath)
    End Sub
    Public Sub FlattenPath()
        If hdcEmf = 0 Then Exit Sub
        mFlattenPath(hdcEmf)
        If fidEPS Then mFlattenPath(hdcPath)
    End Sub

    Public Sub SelectClipPath(ByVal nMode As RegionConstants)
        If hdcEmf = 0 Then Exit Sub
        ' RegionReset removes the clip region instead of using a path.
        If nMode = RegionConstants.RegionReset Then
            SelectClipRgn(hdcEmf, 0)
            If fidEPS Then PrintLine(fidEPS, "initclip")
        Else
            mSelectClipPath(hdcEmf, nMode)
            If fidEPS Then EPSStrokePath(4, nMode)
        End If
    End Sub
    Public Overloads Sub FloodFillBorder(ByVal X As Single, ByVal Y As Single, _
            ByVal BorderColor As Color)
        If hdcEmf = 0 Then Exit Sub
        ' Fills outward from the point until it meets the border colour; not mirrored to EPS.
        ExtFloodFill(hdcEmf, CX(X), CY(Y), CRGB(BorderColor), 0)
    End Sub
    Public Overloads Sub FloodFillBorder(ByVal Point As PointF, ByVal BorderColor As Color)
        If hdcEmf = 0 Then Exit Sub
        ExtFloodFill(hdcEmf, CX(Point.X), CY(Point.Y), CRGB(BorderColor), 0)
    End Sub

    Public Overloads Sub FloodFillSurface(ByVal X As Single, ByVal Y As Single, _
            ByVal SurfaceColor As Color)
        If hdcEmf = 0 Then Exit Sub
        ' Fills the connected area that has the given colour; not mirrored to EPS.
        ExtFloodFill(hdcEmf, CX(X), CY(Y), CRGB(SurfaceColor), 1)
    End Sub
    Public Overloads Sub FloodFillSurface(ByVal Point As PointF, ByVal SurfaceColor As Color)
        If hdcEmf = 0 Then Exit Sub
        ExtFloodFill(hdcEmf, CX(Point.X), CY(Point.Y), CRGB(SurfaceColor), 1)
    End Sub

    '点の描画
    Public Overloads Sub DrawPixel(ByVal X As Single, ByVal Y As Single)
        If hdcEmf = 0 Then Exit Sub
        ' Sets a single metafile pixel to the pen colour; not mirrored to EPS.
        SetPixel(hdcEmf, CX(X), CY(Y), CRGB(pForeColor))
    End Sub
    Public Overloads Sub DrawPixel(ByVal X As Single, ByVal Y As Single, ByVal Color As Color)
        If hdcEmf = 0 Then Exit Sub
        SetPixel(hdcEmf, CX(X), CY(Y), CRGB(Color))
    End Sub
    Public Overloads Sub DrawPixel(ByVal Point As PointF)
        If hdcEmf = 0 Then Exit Sub
        SetPixel(hdcEmf, CX(Point.X), CY(Point.Y), CRGB(pForeColor))
    End Sub
    Public Overloads Sub DrawPixel(ByVal Point As PointF, ByVal Color As Color)
        If hdcEmf = 0 Then Exit Sub
        SetPixel(hdcEmf, CX(Point.X), CY(Point.Y), CRGB(Color))
    End Sub

#End Region

#Region "EPS出力機能"

    'Penオブジェクトに変更があればコマンドを出力する
    'fidEPSの使用確認（呼び出し側)
    Private Sub EPSUpdatePen()
        ' Static locals keep the values last written to this drawing's EPS file. −1 matches no
        ' real value, so the first call writes width, colour and dash; later calls write only what
        ' changed. StartDraw zeroes hPenOrg before its first UpdatePen, so each new file starts
        ' again, as EPSUpdateFont does.
        Static PenStyle As Integer = -1             '前回のペンスタイル
        Static Width As Integer = -1                '前回の線の幅
        Static cColor As Integer = -1               '前回の線の色
        If hPenOrg = 0 Then PenStyle = -1 : Width = -1 : cColor = -1

        ' A pending path is stroked first so that its segments keep the old width. The width is
        ' converted from pixels to points: 2 pixels with kpoint2pixelx = 96 / 72 give 1.5.
        If Width <> pDrawWidth Then
            'pixel->pointへの変換はレーザプリンタ or スクリーンにより異なる
            If bEpsPathOpen Then
                PrintLine(fidEPS, "stroke")
                bEpsPathOpen = False
            End If
            Width = pDrawWidth
            PrintLine(fidEPS, Format(Width / kpoint2pixelx, "#####.0#") & " setlinewidth")
        End If

        If CRGB(pForeColor) <> cColor Then
            If bEpsPathOpen Then
                PrintLine(fidEPS, "stroke")
                bEpsPathOpen = False
            End If
            cColor = CRGB(pForeColor)
            EPSSetColor(cColor)
        End If

        ' Dash lengths are written in EPS units. Invisible writes nothing here; EPSDrawFigure and
        ' EPSStrokePath skip the stroke instead.
        If pDrawStyle <> PenStyle Then
            If bEpsPathOpen Then
                PrintLine(fidEPS, "stroke")
                bEpsPathOpen = False
            End If
            PenStyle = pDrawStyle
            Select Case PenStyle
                Case DrawStyleConstants.Solid
                    PrintLine(fidEPS, "[] 0 setdash")
                Case DrawStyleConstants.Dash
                    PrintLine(fidEPS, "[18 6] 0 setdash")
                Case DrawStyleConstants.Dot
                    PrintLine(fidEPS, "[3 3] 0 setdash")
                Case DrawStyleConstants.DashDot
                    PrintLine(fidEPS, "[12 6 3 6] 0 setdash")
                Case DrawStyleConstants.DashDotDot
                    PrintLine(fidEPS, "[12 3 3 3 3 3] 0 setdash")
                Case DrawStyleConstants.Invisible
                    'CreatePathで行う
            End Select
        End If
    End Sub

    '1回でも描画処理を行えばそのメタファイル編集中に
    'Brushオブジェクトは変化していないものとして扱う
    'fidEPSの使用確認（呼び出し側)
    Private Sub EPSUpdateBrush()
        Static FillStyle As Integer = -1            '前回のFillStyle

        If pFillStyle <> FillStyle Then
            FillStyle = pFillStyle
            'EPSでは模様は使用できないので、一律透明で代用する
        End If
    End Sub

    'Path関数により描かれた図形の描画（Win98側で図形描画コマンドが実行されたとき）
    'fidEPSの使用確認（呼び出し側)
    Private Sub EPSDrawFigure()
        ' Only Solid is filled in EPS. fill and eofill consume the current path, so gsave and
        ' grestore bring the path back for the stroke and restore the pen colour.
        Select Case pFillStyle
            Case FillStyleConstants.Solid
                PrintLine(fidEPS, "gsave")
                EPSSetColor(CRGB(pFillColor))
                If pPolyFillWinding Then
                    PrintLine(fidEPS, "fill")
                Else
                    PrintLine(fidEPS, "eofill")
                End If
                PrintLine(fidEPS, "grestore")
        End Select

        ' The flag is cleared even when Invisible skips the stroke; the next figure's newpath
        ' discards that path.
        If pDrawStyle <> DrawStyleConstants.Invisible Then PrintLine(fidEPS, "stroke")
        bEpsPathOpen = False
    End Sub

    'fidEPSの使用確認（呼び出し側)
    Private Sub EPSSetColor(ByVal cColor As Integer)
        ' Splits the GDI colour value into red, green and blue fractions for setrgbcolor. Example:
        ' 33023 gives 1, 128 / 255 and 0.
        PrintLine(fidEPS, (cColor And &HFF) / 255 & " " & _
                          ((cColor And &HFF00) \ &H100) / 255 & " " & _
                          ((cColor And &HFF0000) \ &H10000) / 255 & " setrgbcolor")
    End Sub

    'パス情報をEPSのパスとして出力する
    'fStrokeFill: 1=ストローク、2=塗りつぶし、4=クリップ
    'fidEPSの使用確認（呼び出し側)
    Private Sub EPSStrokePath(ByVal fStrokeFill As Integer, ByVal fClipMode As RegionConstants)
        Dim pt(,) As Integer
        Dim bt() As Byte
        Dim i As Integer
        Dim n As Integer
        Dim nDummyPt As Integer = 0
        Dim nDummyType As Byte = 0
        ' The first call, with size 0, returns the point count; 0 means there is no path and
        ' nothing is written.
        n = GetPath(hdcPath, nDummyPt, nDummyType, 0)
        If n = 0 Then Exit Sub
        ReDim pt(n - 1, 1)
        ReDim bt(n - 1)
        GetPath(hdcPath, pt(0, 0), bt(0), n)
        For i = 0 To n - 1
            ' Turns CY values into CYY values, because CYY(Y) = ky × (zyy - zy) - CY(Y). Example:
            ' with zy = 0, zyy = 5 and ky = 40, a path point at y 40 becomes 160.
            pt(i, 1) = ky * (zyy - zy) - pt(i, 1)
        Next

        If bEpsPathOpen = False Then
            PrintLine(fidEPS, "newpath")
            bEpsPathOpen = True
        End If

        i = 0
        Do While i < n
            Select Case bt(i)
                Case 2      'PT_LINETO
                    PrintLine(fidEPS, pt(i, 0) & " " & pt(i, 1) & " lineto")
                Case 3      'PT_LINETO Or PT_CLOSEFIGURE
                    PrintLine(fidEPS, pt(i, 0) & " " & pt(i, 1) & " lineto")
                    PrintLine(fidEPS, "closepath")
                Case 4      'PT_BEZIERTO
                    PrintLine(fidEPS, pt(i, 0) & " " & pt(i, 1) & " " & _
                            pt(i + 1, 0) & " " & pt(i + 1, 1) & " " & _
                            pt(i + 2, 0) & " " & pt(i + 2, 1) & " curveto")
                    ' A Bézier entry uses three points; together with the step at the end of the
                    ' loop, i moves past all three. GDI marks a closed figure on the third point.
                    i += 2
                    If bt(i) = 5 Then PrintLine(fidEPS, "closepath")
                Case 5      'PT_BEZIERTO Or PT_CLOSEFIGURE
                    PrintLine(fidEPS, pt(i, 0) & " " & pt(i, 1) & " " & _
                            pt(i + 1, 0) & " " & pt(i + 1, 1) & " " & _
                            pt(i + 2, 0) & " " & pt(i + 2, 1) & " curveto")
                    PrintLine(fidEPS, "closepath")
                    i += 2
                Case 6      'PT_MOVETO
                    PrintLine(fidEPS, pt(i, 0) & " " & pt(i, 1) & " moveto")
            End Select
            i += 1
        Loop

        'クリップ
        If (fStrokeFill And 4) <> 0 Then
            If fClipMode = RegionConstants.RegionAnd Then
                If pPolyFillWinding Then
                    PrintLine(fidEPS, "clip")
                Else
                    PrintLine(fidEPS, "eoclip")
                End If
            ElseIf fClipMode = RegionConstants.RegionCopy Then
                PrintLine(fidEPS, "initclip")
                If pPolyFillWinding Then
                    PrintLine(fidEPS, "clip")
                Else
                    PrintLine(fidEPS, "eoclip")
                End If
            End If
        End If

        '塗りつぶし
        If (fStrokeFill And 2) <> 0 Then
            Select Case pFillStyle
                Case FillStyleConstants.Solid
                    PrintLine(fidEPS, "gsave")
                    EPSSetColor(CRGB(pFillColor))
                    If pPolyFillWinding Then
                        PrintLine(fidEPS, "fill")
                    Else
                        PrintLine(fidEPS, "eofill")
                    End If
                    PrintLine(fidEPS, "grestore")
            End Select
        End If

        'ストローク
        If (fStrokeFill And 1) <> 0 AndAlso pDrawStyle <> DrawStyleConstants.Invisible Then
            PrintLine(fidEPS, "stroke")
        End If
        bEpsPathOpen = False
    End Sub

    '楕円（ベジェ曲線で近似）
    'fidEPSの使用確認（呼び出し側)
    Private Sub EPSEllipse( _
            ByVal X1 As Integer, ByVal Y1 As Integer, _
            ByVal X2 As Integer, ByVal Y2 As Integer)
        ' Approximates the ellipse with eight Bézier curves of 45° each. dt is half a segment
        ' angle, and kb = 4(1 - cos dt) / (3 sin dt) is the control-point length for such a
        ' segment, about 0.265 here. Index 3i holds the on-curve point at angle 2i·dt, 3i - 1 its
        ' incoming control and 3i + 1 its outgoing control; index 23 takes the incoming control of
        ' point 0, and 24 repeats point 0 to close the loop.
        Dim dt As Single            '分割角度の1/2
        Dim kb As Single            'ベジェ制御点の係数
        Dim c As Single
        Dim i As Integer
        Dim j0 As Integer
        Dim j As Integer
        Dim px(24) As Single
        Dim py(24) As Single
        Dim s As Single
        Dim t As Single
        ' The centre and radii treat the right and bottom edges as exclusive. Example: X1 = 0 and
        ' X2 = 101 give xc = 50 and rx = 50.
        Dim xc As Single = (X1 + X2 - 1) / 2
        Dim rx As Single
        Dim yc As Single = (Y1 + Y2 - 1) / 2
        rx = (System.Math.Abs(X2 - X1) - 1) / 2
        Dim ry As Single = (System.Math.Abs(Y2 - Y1) - 1) / 2

        dt = 0.392699
        kb = 4 * (1 - System.Math.Cos(dt)) / (3 * System.Math.Sin(dt))
        For i = 0 To 7
            t = i * 2 * dt
            c = System.Math.Cos(t)
            s = System.Math.Sin(t)
            j = i * 3
            If j = 0 Then
                j0 = 23
            Else
                j0 = j - 1
            End If
            ' Outgoing control points follow the tangent (-rx sin t, ry cos t) scaled by kb, and
            ' incoming ones go the opposite way.
            px(j) = rx * c
            py(j) = ry * s
            s = kb * rx * s
            c = kb * ry * c
            px(j0) = px(j) + s
            py(j0) = py(j) - c
            px(j + 1) = px(j) - s
            py(j + 1) = py(j) + c
        Next
        px(24) = px(0)
        py(24) = py(0)

        If bEpsPathOpen Then PrintLine(fidEPS, "stroke")
        PrintLine(fidEPS, "newpath")
        PrintLine(fidEPS, (xc + px(0)) & " " & (yc + py(0)) & " moveto")
        For i = 1 To 24 Step 3
            PrintLine(fidEPS, (xc + px(i)) & " " & (yc + py(i)) & " " & _
                    (xc + px(i + 1)) & " " & (yc + py(i + 1)) & " " & _
                    (xc + px(i + 2)) & " " & (yc + py(i + 2)) & " curveto")
        Next
        PrintLine(fidEPS, "closepath")
        EPSDrawFigure()
    End Sub

    Private Function ArcTan(ByVal Y As Single, ByVal X As Single) As Single
        Return System.Math.Atan2(Y, X)
    End Function

    <System.ComponentModel.Description("EPSファイルを出力するときのファイル名を設定または取得します。このプロパティがString.Empty（空の文字列）のときはEPSファイルは出力しません。"), _
        System.ComponentModel.DefaultValue("")> _
    Public Property EPSFileName() As String
        Get
            Return pEPSFileName
        End Get
        Set(ByVal value As String)
            ' Nothing is stored as an empty string, which turns EPS output off; the name is read
            ' only when a drawing starts.
            If value Is Nothing Then
                pEPSFileName = String.Empty
            Else
                pEPSFileName = value
            End If
        End Set
    End Property

    '円弧（ベジェ曲線で近似）
    'fChordPie: 0=円弧、1=弦、2=扇形
    'fidEPSの使用確認（呼び出し側)
    Private Sub EPSArc( _
            ByVal X1 As Integer, ByVal Y1 As Integer, _
            ByVal X2 As Integer, ByVal Y2 As Integer, _
            ByVal XR1 As Integer, ByVal YR1 As Integer, _
            ByVal XR2 As Integer, ByVal YR2 As Integer, _
            ByVal bArcTo As Boolean, ByVal fChordPie As Integer)
        ' Approximates an arc of the same ellipse as EPSEllipse with up to eight Bézier curves.
        ' The start and end angles come from the radial points, with Y scaled by rx / ry so they
        ' are angles of the ellipse's parameter. The span is taken in the increasing direction,
        ' with 2π added when it is negative.
        Dim dt As Single            '分割角度の1/2
        Dim a2 As Single            '終了角度
        Dim da As Single            '円弧の角度
        Dim a1 As Single            '開始角度
        Dim kb As Single            'ベジェ制御点の係数
        Dim c As Single
        Dim i As Integer
        Dim j0 As Integer
        Dim j As Integer
        Dim nDiv As Integer         '分割数
        Dim px() As Single
        Dim py() As Single
        Dim s As Single
        Dim t As Single
        Dim xc As Single = (X1 + X2 - 1) / 2
        Dim rx As Single
        Dim yc As Single = (Y1 + Y2 - 1) / 2
        rx = (System.Math.Abs(X2 - X1) - 1) / 2
        Dim ry As Single = (System.Math.Abs(Y2 - Y1) - 1) / 2

        a1 = ArcTan((YR1 - yc) * System.Math.Abs(rx / ry), XR1 - xc)
        a2 = ArcTan((YR2 - yc) * System.Math.Abs(rx / ry), XR2 - xc)
        da = a2 - a1
        If da < 0 Then da = 6.283184 + da
        ' One curve per 45°, rounded, with at least 2 and at most 8. Example: a span of π/2 gives
        ' 2 curves of π/4 each, and a span of 0.3 rounds to 0 and is raised to 2.
        nDiv = da / 0.785398
        If nDiv < 1 Then nDiv = 2
        If nDiv > 8 Then nDiv = 8
        ReDim px(nDiv * 3 + 1)
        ReDim py(nDiv * 3 + 1)

        dt = da / nDiv / 2
        kb = 4 * (1 - System.Math.Cos(dt)) / (3 * System.Math.Sin(dt))
        For i = 0 To nDiv
            t = a1 + i * 2 * dt
            c = System.Math.Cos(t)
            s = System.Math.Sin(t)
            j = i * 3
            If j = 0 Then
                j0 = nDiv * 3 - 1
            Else
                j0 = j - 1
            End If
            px(j) = rx * c
            py(j) = ry * s
            s = kb * rx * s
            c = kb * ry * c
            px(j0) = px(j) + s
            py(j0) = py(j) - c
            px(j + 1) = px(j) - s
            py(j + 1) = py(j) + c
        Next

        ' ArcTo draws a line to the start of the arc; a fresh path for it starts at the world
        ' origin, as in DrawLineTo.
        If bArcTo Then
            If bEpsPathOpen = False Then
                'パスが閉じている
                PrintLine(fidEPS, "newpath")
                PrintLine(fidEPS, CX(0) & " " & CYY(0) & " moveto")
                bEpsPathOpen = True
            End If
            PrintLine(fidEPS, (xc + rx * System.Math.Cos(a1)) & " " & _
                    (yc + ry * System.Math.Sin(a1)) & " lineto")
        Else
            If bEpsPathOpen = False Then
                'パスが閉じている
                PrintLine(fidEPS, "newpath")
                bEpsPathOpen = True
            End If
            PrintLine(fidEPS, (xc + rx * System.Math.Cos(a1)) & " " & _
                    (yc + ry * System.Math.Sin(a1)) & " moveto")
        End If

        ' The last point is taken from a2 itself, so the arc ends exactly at the requested angle.
        px(3 * nDiv) = rx * System.Math.Cos(a2)
        py(3 * nDiv) = ry * System.Math.Sin(a2)
        For i = 1 To nDiv * 3 - 1 Step 3
            PrintLine(fidEPS, (xc + px(i)) & " " & (yc + py(i)) & " " & _
                    (xc + px(i + 1)) & " " & (yc + py(i + 1)) & " " & _
                    (xc + px(i + 2)) & " " & (yc + py(i + 2)) & " curveto")
        Next
        ' The path stays open, so a plain arc is stroked later together with the neighbouring
        ' segments, while chords and pies are finished below.
        bEpsPathOpen = True

        If fChordPie = 1 Then
            PrintLine(fidEPS, "closepath")
            EPSDrawFigure()
        ElseIf fChordPie = 2 Then
            PrintLine(fidEPS, xc & " " & yc & " lineto")
            PrintLine(fidEPS, "closepath")
            EPSDrawFigure()
        End If
    End Sub

    'Fontオブジェクトに変化があった場合は
    'fidEPSの使用確認（呼び出し側)
    Private Sub EPSUpdateFont()
        ' Static EpsFontName holds the last selectfont line written. A zero hFontOrg means a new
        ' drawing, so the value is cleared and the line is written again.
        Static EpsFontName As String        '前回のFont.Name

        Dim p As Integer
        If hFontOrg = 0 Then EpsFontName = Nothing
        '実行時付加属性
        Dim F1 As String            'プロパティのフォント名
        Dim F2 As String            'プリンタの持つフォント名
        Dim F3 As String            'ユーザが整形したフォント名
        Dim F As String             'PostScriptフォント名
        F1 = MyBase.Font.Name
        ' Three common Windows families map to sets of four PostScript names, and any other font
        ' falls back to the default set unless an EPSFontChanged handler changes the list.
        Select Case F1
            Case "Arial"
                F2 = "Helvetica|Helvetica-Bold|Helvetica-Oblique|Helvetica-BoldOblique"
            Case "Times New Roman"
                F2 = "Times-Roman|Times-Bold|Times-Italic|Times-BoldItalic"
            Case "Courier New"
                F2 = "Courier|Courier-Bold|Courier-Oblique|Courier-BoldOblique"
            Case "Symbol"
                F2 = "Symbol|Symbol|Symbol|Symbol"
            Case Else
                F2 = "Times-Roman|Times-Bold|Times-Italic|Times-BoldItalic"
        End Select
        RaiseEvent EPSFontChanged(F1, F2)
        F3 = String.Empty
        ' Walks the |-separated list and keeps the field that matches the style: first regular,
        ' second bold, third italic, fourth bold italic.
        If F2.Length > 0 Then
            F2 = F2 & "|"
            Do
                p = InStr(F2, "|")
                If Not (MyBase.Font.Bold) And Not (MyBase.Font.Italic) Then
                    F3 = F2.Substring(0, p - 1)
                    Exit Do
                End If
                F2 = Mid(F2, p + 1)
                p = InStr(F2, "|")
                If MyBase.Font.Bold And Not (MyBase.Font.Italic) Then
                    F3 = F2.Substring(0, p - 1)
                    Exit Do
                End If
                F2 = Mid(F2, p + 1)
                p = InStr(F2, "|")
                If Not (MyBase.Font.Bold) And MyBase.Font.Italic Then
                    F3 = F2.Substring(0, p - 1)
                    Exit Do
                End If
                F2 = Mid(F2, p + 1)
                p = InStr(F2, "|")
                If MyBase.Font.Bold And MyBase.Font.Italic Then
                    F3 = F2.Substring(0, p - 1)
                    Exit Do
                End If
            Loop
        End If
        ' An empty list leads here, and a name is built from the Windows font plus -Bold, -Italic
        ' or -BoldItalic.
        If F3.Length = 0 Then
            If Not (MyBase.Font.Bold) And Not (MyBase.Font.Italic) Then
                F3 = MyBase.Font.Name
            ElseIf (MyBase.Font.Bold) And Not (MyBase.Font.Italic) Then
                F3 = MyBase.Font.Name & "-Bold"
            ElseIf Not (MyBase.Font.Bold) And (MyBase.Font.Italic) Then
                F3 = MyBase.Font.Name & "-Italic"
            ElseIf (MyBase.Font.Bold) And (MyBase.Font.Italic) Then
                F3 = MyBase.Font.Name & "-BoldItalic"
            End If
        End If

        ' The size is converted to metafile pixels to match the EPS coordinates. Example: 12 pt at
        ' 96 dpi with ksc 1 gives 16, written as 16.0.
        F = "/" & F3 & " " & Format(MyBase.Font.SizeInPoints * kpoint2pixely * ksc, _
            "#####.0#") & " selectfont"

        If F <> EpsFontName Then
            EpsFontName = F

            PrintLine(fidEPS, F)
        End If
    End Sub

    '境界線の描画（親からの再描画命令を上書きするため)

    <System.ComponentModel.DefaultValue(GetType(Windows.Forms.BorderStyle), "Fixed3D"), _
     System.ComponentModel.Description("コントロールの境界線を設定または取得します。" & _
        "このプロパティはBorderExStyleプロパティがNoneのときのみ有効です。"), _
     System.ComponentModel.Category("表示")> _
    Public Shadows Property BorderStyle() As System.Windows.Forms.BorderStyle
        Get
            Return pBorderStyle
        End Get
        Set(ByVal value As System.Windows.Forms.BorderStyle)
            ' The value is always stored, but it is applied to the base control only while
            ' BorderExStyle is None; the frame is then repainted.
            pBorderStyle = value
            If pBorderExStyle = BorderExStyleConstants.None Then
                MyBase.BorderStyle = pBorderStyle
            End If
            DrawBorder()
        End Set
    End Property

    Public Enum BorderExStyleConstants
        None
        VisualStyle1
        VisualStyle2
        Colored
        ColoredSoft
        ColoredDot
        ColoredDash
    End Enum
    <System.ComponentModel.Description("境界線の拡張スタイルを設定または取得します。" & _
        "このプロパティにNone以外の値を設定したときは、BorderStyleプロパティは無視されます。"), _
     System.ComponentModel.DefaultValue(GetType(BorderExStyleConstants), "None"), _
     System.ComponentModel.Category("表示")> _
    Public Property BorderExStyle() As BorderExStyleConstants
        Get
            Return pBorderExStyle
        End Get
        Set(ByVal value As BorderExStyleConstants)
            ' Styles that draw one ring use the FixedSingle frame. VisualStyle2 and ColoredSoft
            ' draw two rings and use Fixed3D, and None returns to the stored BorderStyle.
            pBorderExStyle = value
            Select Case pBorderExStyle
                Case BorderExStyleConstants.VisualStyle1, BorderExStyleConstants.Colored, _
                        BorderExStyleConstants.ColoredDot, BorderExStyleConstants.ColoredDash
                    MyBase.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
                Case BorderExStyleConstants.VisualStyle2, BorderExStyleConstants.ColoredSoft
                    MyBase.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
                Case BorderExStyleConstants.None
                    MyBase.BorderStyle = pBorderStyle
            End Select
            DrawBorder()
        End Set
    End Property

    <System.ComponentModel.Category("表示"), System.ComponentModel.Description( _
        "BorderExStyleプロパティがColoredまたはColoredSoftのときの境界線の色を設定または取得します。"), _
        System.ComponentModel.DefaultValue(GetType(Color), "ControlDarkDark")> _
    Public Property BorderColor() As Color
        Get
            Return pBorderColor
        End Get
        Set(ByVal value As Color)
            ' An empty Color is ignored.
            If value <> Nothing Then
                pBorderColor = value
                DrawBorder()
            End If
        End Set
    End Property

    Private Function DrawBorder() As Boolean
        ' Paints the frame through the whole-window DC over a rectangle the size of the window.
        ' Returns False before the handle exists or on any exception, so WndProc then lets the
        ' default painting run.
        If Me.IsHandleCreated = False Then Return False
        Try
            Dim hDC As Integer = GetWindowDC(Me.Handle.ToInt32)
            Dim g As System.Drawing.Graphics
            g = Graphics.FromHdc(New IntPtr(hDC))
            Dim r As New System.Drawing.Rectangle(0, 0, Me.Width, Me.Height)

            Select Case pBorderExStyle
                Case BorderExStyleConstants.None
                    Select Case pBorderStyle
                        Case Windows.Forms.BorderStyle.FixedSingle
                            'ビジュアルスタイルの調査は不可能
                            System.Windows.Forms.ControlPaint.DrawBorder(g, r, _
                                Color.Black, ButtonBorderStyle.Solid)
                        Case Windows.Forms.BorderStyle.Fixed3D
                            System.Windows.Forms.ControlPaint.DrawBorder3D(g, r, _
                                Border3DStyle.Sunken)
                    End Select
                Case BorderExStyleConstants.VisualStyle1
                    If System.Windows.Forms.VisualStyles.VisualStyleInformation.IsSupportedByOS AndAlso _
                            System.Windows.Forms.VisualStyles.VisualStyleInformation.IsEnabledByUser Then
                        r.Width -= 1
                        r.Height -= 1
                        System.Windows.Forms.ControlPaint.DrawVisualStyleBorder(g, r)
                    Else
                        'ビジュアルスタイルが調査不能なら黒い細線で代用する
                        System.Windows.Forms.ControlPaint.DrawBorder(g, r, _
                            Color.Black, ButtonBorderStyle.Solid)
                    End If
                Case BorderExStyleConstants.VisualStyle2
                    If System.Windows.Forms.VisualStyles.VisualStyleInformation.IsSupportedByOS AndAlso _
                            System.Windows.Forms.VisualStyles.VisualStyleInformation.IsEnabledByUser Then
                        'ビジュアルスタイルのとき
                        Dim r2 As System.Drawing.Rectangle = r
                        r2.Inflate(-1, -1)
                        System.Windows.Forms.ControlPaint.DrawBorder(g, r2, _
                            Me.BackColor, ButtonBorderStyle.Solid)
                        r.Width -= 1
                        r.Height -= 1
                        System.Windows.Forms.ControlPaint.DrawVisualStyleBorder(g, r)
                    Else
                        'ビジュアルスタイルではないときは従来の描画を行う
                        System.Windows.Forms.ControlPaint.DrawBorder3D(g, r, _
                            Border3DStyle.Sunken)
                    End If
                Case BorderExStyleConstants.Colored
                    System.Windows.Forms.ControlPaint.DrawBorder(g, r, _
                        pBorderColor, ButtonBorderStyle.Solid)
                Case BorderExStyleConstants.ColoredSoft
                    Dim r2 As System.Drawing.Rectangle = r
                    r2.Inflate(-1, -1)
                    ' Both rings are first painted with BackColor, so the translucent border
                    ' colours, alpha 128 outside and 64 inside, blend over the background rather
                    ' than over earlier paint.
                    System.Windows.Forms.ControlPaint.DrawBorder(g, r, _
                        Me.BackColor, ButtonBorderStyle.Solid)
                    System.Windows.Forms.ControlPaint.DrawBorder(g, r2, _
                        Me.BackColor, ButtonBorderStyle.Solid)
                    System.Windows.Forms.ControlPaint.DrawBorder(g, r, _
                        Color.FromArgb(128, pBorderColor), ButtonBorderStyle.Solid)
                    System.Windows.Forms.ControlPaint.DrawBorder(g, r2, _
                        Color.FromArgb(64, pBorderColor), ButtonBorderStyle.Solid)
                Case BorderExStyleConstants.ColoredDot
                    ' A solid BackColor pass comes first so that the gaps in the dotted line show
                    ' the background colour.
                    System.Windows.Forms.ControlPaint.DrawBorder(g, r, _
                        Me.BackColor, ButtonBorderStyle.Solid)
                    System.Windows.Forms.ControlPaint.DrawBorder(g, r, _
                        pBorderColor, ButtonBorderStyle.Dotted)
                Case BorderExStyleConstants.ColoredDash
                    System.Windows.Forms.ControlPaint.DrawBorder(g, r, _
                        Me.BackColor, ButtonBorderStyle.Solid)
                    System.Windows.Forms.ControlPaint.DrawBorder(g, r, _
                        pBorderColor, ButtonBorderStyle.Dashed)
            End Select

            ' The Graphics is disposed before its HDC is released.
            g.Dispose()
            ReleaseDC(Me.Handle.ToInt32, hDC)
            Return True
        Catch ex As Exception
            'Inflateメソッド実行時に無効な座標範囲指定例外が発生する
            '可能性がある
            Return False
        End Try
    End Function

    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        Const WM_NCPAINT As Integer = &H85

        '境界線の再描画メッセージを処理
        If m.Msg = WM_NCPAINT Then
            ' Returning zero marks WM_NCPAINT as handled, so the default frame is not painted over
            ' this one.
            If DrawBorder() Then
                m.Result = IntPtr.Zero
            Else
                MyBase.WndProc(m)
            End If
        Else
            MyBase.WndProc(m)
        End If
    End Sub

#End Region

#Region "初期化"

    Public Sub New()

        ' この呼び出しは、Windows フォーム デザイナで必要です。
        InitializeComponent()

        ' InitializeComponent() 呼び出しの後で初期化を追加します。
        If String.IsNullOrEmpty(pPassword) Then
            ' pPassword starts as Nothing, so this runs for each new instance and leaves at least
            ' an empty string.
            pPassword = GetSetting("EmfBoxControl", "Settings", _
                "Password", "")
        End If
    End Sub

#End Region

    Private Sub EmfBox_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize
        ' Repaints the frame at the new size.
        DrawBorder()
    End Sub
End Class
