''' <summary>
''' Wraps a native text editor exported by Footy.dll as a .NET object. Each instance claims a
''' numeric ID from a table shared by all instances, creates the native control inside an owner
''' Windows Forms control, and then sends every property and method through a P/Invoke call keyed by
''' that ID. Native results are compared with F_RET_OK and turned into Booleans, while text getters
''' allocate StringBuilder buffers sized by a prior length query. Native notifications arrive
''' through delegates held in fields and are raised again as .NET events. Most setters pass
''' m_nAutoRedraw as the redraw flag, and Dispose frees the native control and releases its ID for
''' reuse.
''' </summary>
Public Class FootyCtrl
    ''' <summary>
    ''' Declare statements are implicitly Shared, so the two version functions can be called without
    ''' an instance, and unlike the rest they take no control ID.
    ''' </summary>
    Public Declare Function GetFootyVer Lib "Footy.dll" Alias "GetFootyVer" () As Integer
    Public Declare Function GetFootyBetaVer Lib "Footy.dll" Alias "GetFootyBetaVer" () As Integer
    ''' <summary>
    ''' Called by the constructor with the new slot count each time the ID table grows by one.
    ''' </summary>
    Private Declare Function FootyRedim Lib "Footy.dll" Alias "FootyRedim" (ByVal num As Integer) As Integer
    Private Declare Function FootyDelete Lib "Footy.dll" Alias "FootyDelete" (ByVal id As Integer) As Integer
    Private Declare Function FootyCreate Lib "Footy.dll" Alias "FootyCreate" (ByVal id As Integer, ByVal hWnd As Integer, _
                                                                              ByVal x As Integer, ByVal y As Integer, ByVal dx As Integer, ByVal dy As Integer) As Integer
    Private Declare Function FootySetFocus Lib "Footy.dll" Alias "FootySetFocus" (ByVal id As Integer) As Integer
    Private Declare Function FootySetPos Lib "Footy.dll" Alias "FootySetPos" (ByVal id As Integer, ByVal x As Integer, ByVal y As Integer, _
                                                                              ByVal dx As Integer, ByVal dy As Integer) As Integer
    Private Declare Function FootyRefresh Lib "Footy.dll" Alias "FootyRefresh" (ByVal id As Integer) As Integer
    Private Declare Function FootySetVisible Lib "Footy.dll" Alias "FootySetVisible" (ByVal id As Integer, ByVal v As Integer) As Integer
    Private Declare Function FootyGetWnd Lib "Footy.dll" Alias "FootyGetWnd" (ByVal id As Integer) As IntPtr
    Private Declare Function FootyCopy Lib "Footy.dll" Alias "FootyCopy" (ByVal id As Integer) As Integer
    Private Declare Function FootyCut Lib "Footy.dll" Alias "FootyCut" (ByVal id As Integer) As Integer
    Private Declare Function FootyPaste Lib "Footy.dll" Alias "FootyPaste" (ByVal id As Integer) As Integer
    Private Declare Function FootyUndo Lib "Footy.dll" Alias "FootyUndo" (ByVal id As Integer) As Integer
    Private Declare Function FootyRedo Lib "Footy.dll" Alias "FootyRedo" (ByVal id As Integer) As Integer
    Private Declare Function FootyIndent Lib "Footy.dll" Alias "FootyIndent" (ByVal id As Integer) As Integer
    Private Declare Function FootyUnIndent Lib "Footy.dll" Alias "FootyUnIndent" (ByVal id As Integer) As Integer
    Private Declare Function FootySelectAll Lib "Footy.dll" Alias "FootySelectAll" (ByVal id As Integer) As Integer
    Private Declare Function FootySetText Lib "Footy.dll" Alias "FootySetText" (ByVal id As Integer, ByVal pszText As String) As Integer
    Private Declare Function FootyGetTextLength Lib "Footy.dll" Alias "FootyGetTextLength" (ByVal id As Integer) As Integer
    ''' <summary>
    ''' The third argument selects the line ending of the returned text, and the Text property
    ''' passes LineType.RETLINE_AUTO.
    ''' </summary>
    Private Declare Function FootyGetText Lib "Footy.dll" Alias "FootyGetText" (ByVal id As Integer, ByVal pOut As System.Text.StringBuilder, ByVal ret As Integer) As Integer
    Private Declare Function FootyGetLines Lib "Footy.dll" Alias "FootyGetLines" (ByVal id As Integer) As Integer
    Private Declare Function FootySetSelText Lib "Footy.dll" Alias "FootySetSelText" (ByVal id As Integer, ByVal pszText As String) As Integer
    ''' <summary>
    ''' There is no size argument, so the builder's capacity must already cover the selection;
    ''' SelText sizes it from SelLength first.
    ''' </summary>
    Private Declare Function FootyGetSelText Lib "Footy.dll" Alias "FootyGetSelText" (ByVal id As Integer, ByVal pOut As System.Text.StringBuilder) As Integer
    Private Declare Function FootyGetLineData Lib "Footy.dll" Alias "FootyGetLineData" (ByVal id As Integer, ByVal line As Integer) As String
    Private Declare Function FootyGetLineLen Lib "Footy.dll" Alias "FootyGetLineLen" (ByVal id As Integer, ByVal line As Integer) As Integer
    Private Declare Function FootyGetLineCode Lib "Footy.dll" Alias "FootyGetLineCode" (ByVal id As Integer) As Integer
    ''' <summary>
    ''' The A pair addresses each end of a selection as a line plus a position, while the B pair
    ''' uses one position per end; only the B pair is used by the properties below.
    ''' </summary>
    Private Declare Function FootySetSelA Lib "Footy.dll" Alias "FootySetSelA" (ByVal id As Integer, ByVal sLine As Integer, ByVal sPos As Integer, ByVal eLine As Integer, _
                                                                                ByVal ePos As Integer) As Integer
    Private Declare Function FootyGetSelA Lib "Footy.dll" Alias "FootyGetSelA" (ByVal id As Integer, ByRef sLine As Integer, ByRef sPos As Integer, _
                                                                                 ByRef eLine As Integer, ByRef ePos As Integer) As Integer
    Private Declare Function FootySetSelB Lib "Footy.dll" Alias "FootySetSelB" (ByVal id As Integer, ByVal sPos As Integer, ByVal ePos As Integer) As Integer
    Private Declare Function FootyGetSelB Lib "Footy.dll" Alias "FootyGetSelB" (ByVal id As Integer, ByRef pStart As Integer, ByRef pEnd As Integer) As Integer
    Private Declare Function FootyGetCaretLine Lib "Footy.dll" Alias "FootyGetCaretLine" (ByVal id As Integer) As Integer
    Private Declare Function FootyGetCaretPos Lib "Footy.dll" Alias "FootyGetCaretPos" (ByVal id As Integer) As Integer
    Private Declare Function FootySetCaretLine Lib "Footy.dll" Alias "FootySetCaretLine" (ByVal id As Integer, ByVal line As Integer) As Integer
    Private Declare Function FootySetCaretPos Lib "Footy.dll" Alias "FootySetCaretPos" (ByVal id As Integer, ByVal pos As Integer) As Integer
    Private Declare Function FootyGetCaretThrough Lib "Footy.dll" Alias "FootyGetCaretThrough" (ByVal id As Integer) As Integer
    Private Declare Function FootySetCaretThrough Lib "Footy.dll" Alias "FootySetCaretThrough" (ByVal id As Integer, ByVal pos As Integer) As Integer
    Private Declare Function FootySetMark Lib "Footy.dll" Alias "FootySetMark" (ByVal id As Integer, ByVal line As Integer, ByVal mark As Integer, _
                                                                                Optional ByVal bRedraw As Integer = 1) As Integer
    Private Declare Function FootyGetMark Lib "Footy.dll" Alias "FootyGetMark" (ByVal id As Integer, ByVal line As Integer) As Integer
    Private Declare Function FootySetHighlight Lib "Footy.dll" Alias "FootySetHighlight" (ByVal id As Integer, ByVal szString As String, _
                                                                ByVal bBS As Integer, Optional ByVal bRedraw As Integer = 1) As Integer
    Private Declare Function FootySetEmphasis Lib "Footy.dll" Alias "FootySetEmphasis" (ByVal id As Integer, ByVal szWord1 As String, _
                                                                  ByVal szWord2 As String, ByVal nType As Integer, ByVal color As Integer, _
                                                                  ByVal bIndependence As Integer, ByVal nLevel As Integer, Optional ByVal nPLevel As Integer = 0, _
                                                                  Optional ByVal bBold As Integer = 0) As Integer
    Private Declare Function FootyAddEmphasis Lib "Footy.dll" Alias "FootyAddEmphasis" (ByVal id As Integer, ByVal szWord1 As String, _
                                                                ByVal szWord2 As String, ByVal nType As Integer, ByVal color As Integer, ByVal nStatus As Integer, _
                                                                ByVal nLevel As Integer, Optional ByVal nPLevel As Integer = 0) As Integer
    Private Declare Function FootyEndEmphasis Lib "Footy.dll" Alias "FootyEndEmphasis" (ByVal id As Integer) As Integer
    Private Declare Function FootyResetEmphasis Lib "Footy.dll" Alias "FootyResetEmphasis" (ByVal id As Integer, Optional ByVal bRedraw As Integer = 1) As Integer
    Private Declare Function FootyFontDialog Lib "Footy.dll" Alias "FootyFontDialog" (ByVal id As Integer, ByVal szFontName As System.Text.StringBuilder, Optional ByVal bRedraw As Integer = 1) As Integer
    Private Declare Function FootySetFont Lib "Footy.dll" Alias "FootySetFont" (ByVal id As Integer, ByVal szFontName As String, ByVal point As Integer, Optional ByVal bRedraw As Integer = 1) As Integer
    Private Declare Function FootySetColor Lib "Footy.dll" Alias "FootySetColor" (ByVal id As Integer, ByVal obj As Integer, ByVal color As Integer, Optional ByVal bRedraw As Integer = 1) As Integer
    ''' <summary>
    ''' Its bRedraw default is -1, unlike the 1 used elsewhere, but the MarkVisible wrapper always
    ''' passes m_nAutoRedraw explicitly.
    ''' </summary>
    Private Declare Function FootySetMarkVisible Lib "Footy.dll" Alias "FootySetMarkVisible" (ByVal id As Integer, ByVal obj As Integer, ByVal bVisible As Integer, Optional ByVal bRedraw As Integer = -1) As Integer
    Private Declare Function FootySetMetrics Lib "Footy.dll" Alias "FootySetMetrics" (ByVal id As Integer, ByVal obj As Integer, ByVal num As Integer, Optional ByVal bRedraw As Integer = 1) As Integer
    Private Declare Function FootyGetMetrics Lib "Footy.dll" Alias "FootyGetMetrics" (ByVal id As Integer, ByVal obj As Integer) As Integer
    Private Declare Function FootyWriteEnable Lib "Footy.dll" Alias "FootyWriteEnable" (ByVal id As Integer, ByVal bEnable As Integer) As Integer
    Private Declare Function FootySetLapel Lib "Footy.dll" Alias "FootySetLapel" (ByVal id As Integer, ByVal bLapel As Integer, ByVal JPNhyphenation As Integer, Optional ByVal bRedraw As Integer = 1) As Integer

    ''' <summary>
    ''' Each registration marshals a delegate to a native function pointer for the given ID; the
    ''' third argument is the context pointer for that callback.
    ''' </summary>
    Private Declare Function FootyEventCaretMove Lib "Footy.dll" (ByVal id As Integer, ByVal pFunc As FuncCaretMove, ByVal pParam As IntPtr) As Integer
    Private Declare Function FootyEventSelChange Lib "Footy.dll" (ByVal id As Integer, ByVal pFunc As FuncSelChange, ByVal pParam As IntPtr) As Integer
    Private Declare Function FootyEventInsChange Lib "Footy.dll" (ByVal id As Integer, ByVal pFunc As FuncInsChange, ByVal pParam As IntPtr) As Integer
    Private Declare Function FootyEventChange Lib "Footy.dll" (ByVal id As Integer, ByVal pFunc As FuncChange, ByVal pParam As IntPtr) As Integer
    Private Declare Function FootyEventContextMenu Lib "Footy.dll" (ByVal id As Integer, ByVal pFunc As FuncContext, ByVal pParam As IntPtr) As Integer
    Private Declare Function FootyEventMouseMove Lib "Footy.dll" (ByVal id As Integer, ByVal pFunc As FuncMouseMove, ByVal pParam As IntPtr) As Integer

    ''' <summary>
    ''' Sizes the face-name buffer in FontDialog, which adds one for the terminator, giving a
    ''' capacity of 33 characters.
    ''' </summary>
    Private Const LF_FACESIZE As Integer = 32        '//フォント名の最大長
    ''' <summary>
    ''' These values are single bits (1, 2, 4, 8) and can be combined with Or; F_CM_ALLMODE is -1,
    ''' which as a Short has every bit set and so covers all of them.
    ''' </summary>
    Public Const F_CM_ALLMODE As Short = -1         '//すべてのテキストを色付け
    Public Const F_CM_MAIL As Short = 1             '//メールアドレス
    Public Const F_CM_HTTP As Short = 2             '//HTTP  ( ttp://～ )
    Public Const F_CM_HTTPS As Short = 4            '//HTTPS ( ttps://～ )
    Public Const F_CM_FTP As Short = 8              '//FTP   ( ftp://～ )

    ''' <summary>
    ''' Each flag is a distinct bit, so they combine with Or, for example F_SE_BOLD Or F_SE_HEAD
    ''' gives &amp;H41.
    ''' </summary>
    Public Const F_SE_BOLD As Short = &H1            '//ボールド
    Public Const F_SE_NON_BS As Short = &H2          '//単語を重複して強調しない
    Public Const F_SE_INDEPENDENCE_A As Short = &H4  '//独立（英字）
    Public Const F_SE_INDEPENDENCE_B As Short = &H8  '//独立（カタカナ）
    Public Const F_SE_INDEPENDENCE_C As Short = &H10 '//独立（数字）
    Public Const F_SE_INDEPENDENCE_D As Short = &H20 '//独立（記号）
    Public Const F_SE_HEAD As Short = &H40           '//行頭であること

    ''' <summary>
    ''' These are distinct bits as well, so several modes can be joined into one value with Or.
    ''' </summary>
    Public Const F_OLE_CUT As Short = &H1            '//内部形式をクリップボードへカット
    Public Const F_OLE_COPY As Short = &H2           '//内部形式をクリップボードへコピー
    Public Const F_OLE_N_IN As Short = &H4           '//内部形式のドラック＆ドロップを許可
    Public Const F_OLE_N_OUT As Short = &H8          '//内部形式のドラック＆ドロップを禁止
    Public Const F_OLE_CTRL As Short = &H10          '//Ctrlを押している場合に内部形式のドラッグ＆ドロップを行う

    '　リターンコード
    Private Const F_RET_OK As Short = -1             '//操作に成功した
    ''' <summary>
    ''' Every return code is negative, from -1 down to -12, so success must be tested against
    ''' F_RET_OK (-1) and not against zero; FontDialog relies on this by reading a non-negative
    ''' result as a point size.
    ''' </summary>
    Private Const F_RET_FAILED As Short = -2         '//操作に失敗した
    Private Const F_RET_MEMORY As Short = -3         '//メモリが確保できなかった
    Private Const F_RET_PROGRAM As Short = -4        '//Win32APIがエラー
    Private Const F_RET_OUTID As Short = -5          '//IDが範囲外
    Private Const F_RET_CANCELED As Short = -6       '//キャンセルされた
    Private Const F_RET_CANNOTWRITE As Short = -7    '//ReadOnly
    Private Const F_RET_OVER_MAX As Short = -8       '//最大値を超えている
    Private Const F_RET_OVER_LINE As Short = -9      '//行方向の制限を超えている
    Private Const F_RET_OVER_INTE As Short = -10     '//互換性の無い型
    Private Const F_RET_ALREADY As Short = -11       '//前後が同値
    Private Const F_RET_NSELECTING As Short = -12    '//選択が行われていない

    ''' <summary>
    ''' Passed as the line-ending selector to FootyGetText.
    ''' </summary>
    Enum LineType
        RETLINE_CRLF = 1
        RETLINE_CR = 2
        RETLINE_LF = 3
        RETLINE_AUTO = 4
    End Enum

    ''' <summary>
    ''' MarkType runs from 0 to 5 and MarkColType continues from 6 to 20, so both MarkColor
    ''' overloads can share FootySetColor's obj argument without two names colliding on one value.
    ''' </summary>
    Public Enum MarkType
        F_SC_TAB = 0                 '//TAB
        F_SC_HALFSPACE = 1           '//半角空白
        F_SC_NORMALSPACE = 2         '//全角空白
        F_SC_UNDERLINE = 3           '//アンダーライン
        F_SC_CRLF = 4                '//改行
        F_SC_EOF = 5                 '//EOF
    End Enum

    Public Enum MarkColType
        F_SC_DEFAULT = 6             '//ディフォルト
        F_SC_LINENUM = 7             '//行番号
        F_SC_LINENUMBORDER = 8       '//行番号/ラインの境界線
        F_SC_CARETLINE = 9           '//カレット行
        F_SC_RULER_TXT = 10          '//ルーラ文字
        F_SC_RULER_BK = 11           '//ルーラ背景
        F_SC_RULER_LINE = 12         '//ルーラライン
        F_SC_CARETPOS = 13           '//カレット
        F_SC_URL = 14                '//URL
        F_SC_MAIL = 15               '//メール
        F_SC_HIGHLIGHT_TXT = 16      '//強調ワード文字
        F_SC_HIGHLIGHT_BK = 17       '//強調ワード背景
        F_SC_BACKGROUND = 18         '//背景
        F_SC_URL_UNDER = 19          '//URL下線
        F_SC_MAIL_UNDER = 20         '//メール下線
    End Enum

    ''' <summary>
    ''' LineMark converts the native result with CType, which does not check the range, so an
    ''' unexpected native value comes back as an unnamed LineMarkType value.
    ''' </summary>
    Public Enum LineMarkType
        F_MARK_NONE = 0         '//マーク無し
        F_MARK_BB = 1           '//ブックマーク(青)
        F_MARK_RB = 2           '//ブックマーク(赤)
        F_MARK_GB = 3           '//ブックマーク(緑)
    End Enum

    ''' <summary>
    ''' These three status enums are the targets of the casts in OnMouseMove, OnCaretMove and
    ''' OnChange; any value outside the listed members is passed through unnamed.
    ''' </summary>
    Public Enum MouseMoveStatus
        FEMM_NONE = 0
        FEMM_ONLN = 1
        FEMM_ONRL = 2
        FEMM_DRAG = 3
        FEMM_DRAGLN = 4
        FEMM_ON_URL = 5
        FEMM_ON_MAIL = 6
    End Enum

    Public Enum CaretMoveStatus
        FECM_COMMAND = 0
        FECM_KEY = 1
        FECM_MOUSE = 2
        FECM_OLE = 3
    End Enum

    Public Enum ChangeStatus
        FECH_SB = 0
        FECH_IME = 1
        FECH_RETURN = 2
        FECH_BS = 3
        FECH_DEL = 4
        FECH_PASTE = 5
        FECH_CUT = 6
        FECH_UNDO = 7
        FECH_REDO = 8
        FECH_TAB = 9
        FECH_SETSEL = 10
        FECH_SETTEXT = 11
        FECH_INDENT = 12
        FECH_REINDENT = 13
        FECH_OLE = 14
    End Enum

    ''' <summary>
    ''' Sent as the obj argument of FootySetMetrics by SetMetrics, with the meaning of num depending
    ''' on the member chosen.
    ''' </summary>
    Public Enum SetMetType
        F_SM_TAB = 0                '//タブ幅
        F_SM_RULER = 1              '//ルーラー(自動=-1/手動=0/非表示=-2)
        F_SM_LINENUM = 2            '//選択状態の文字を色付けするかどうか(色付け=1/無し=0)
        F_SM_ROP2 = 3               '//タグジャンプ時にキャレット位置に印を付けるかどうか(マーク=1/無し=0)
        F_SM_FN_WEIGHT = 4          '//フォントの太さ(400/700/800)
        F_SM_WHEELSCROLL = 5        '//マウスホイールスクロール量(システム指定=-1)
        F_SM_LINESPACE = 6          '//行間
        F_SM_CLICKABLE_MODE = 7     '//URL,メール,強調のON/OFF
        F_SM_OLEMODE = 8            '//OLEのModeを登録
        F_SM_URLLINEMODE = 9        '//URLのアンダーラインのON/OFF
        F_SM_MAILLINEMODE = 10      '//メールのアンダーラインのON/OFF
        F_SM_BORDERLINEMODE = 11    '//行番号と本文の間を線で区切る(有=1/無=0/デフォルト=-1)
        F_SM_INSERTMODE = 12        '//挿入モード(挿入=0/上書=1/(0と1以外の時、切り替える))
        F_SM_LINEMARGIN = 13        '//行間の大きさ
        F_SM_OWNDRAW = 14           '//オーナードローを使用
        F_SM_CREATESHOW = 15        '//Create時表示するかどうかを設定する
        F_SM_UNDONUM = 16           '//UndoReduをセットする
        F_SM_SELGETMODE = 17        '//選択状態のGet情報をセットする
        F_SM_SETSELMODE = 18        '//選択状態のSet情報をセットする
    End Enum

    Public Enum JpnType
        F_JPN_NONE = 0
        F_JPN_SOFT = 1
        F_JPN_NORMAL = 2
        F_JPN_HARD = 3
    End Enum

    ''' <summary>
    ''' Sent as the obj argument of FootyGetMetrics by GetMetrics, which returns the raw native
    ''' integer.
    ''' </summary>
    Public Enum GetMetType
        F_GM_FONTWIDTH = 0      '//シングルバイト文字の幅  
        F_GM_FONTHEIGHT = 1     '//文字の高さ  
        F_GM_UNDOREM = 2        '//Undoの残り数  
        F_GM_REDOREM = 3        '//Redoの残り数  
        F_GM_CARETPOS_X = 4     '//キャレット位置  
        F_GM_CARETPOS_Y = 5     '//キャレット位置  
    End Enum

    ''' <summary>
    ''' Passed as nType to FootyAddEmphasis through AddEmphasis.
    ''' </summary>
    Enum EmpType
        EMP_INVALIDITY = 0   '強調機能を無効にする
        EMP_WORD = 1         '強調単語
        EMP_LINE_AFTER = 2   '強調ライン（以降）
        EMP_LINE_BETWEEN = 3 '強調ライン（指定文字間）
        EMP_MULTI_BETWEEN = 4
    End Enum

#Region "コントロール作成用"

    ''' <summary>
    ''' Each signature matches the pFunc parameter of its FootyEvent* declaration; the handlers in
    ''' this class ignore id and pParam, because each delegate is already bound to its own instance.
    ''' </summary>
    Delegate Sub FuncCaretMove(ByVal id As Integer, ByVal pParam As IntPtr, ByVal nStatus As Integer)
    Delegate Sub FuncSelChange(ByVal id As Integer, ByVal pParam As IntPtr)
    Delegate Sub FuncInsChange(ByVal id As Integer, ByVal pParam As IntPtr, ByVal nStatus As Integer)
    Delegate Sub FuncChange(ByVal id As Integer, ByVal pParam As IntPtr, ByVal nStatus As Integer)
    Delegate Sub FuncContext(ByVal id As Integer, ByVal pParam As IntPtr)
    Delegate Sub FuncMouseMove(ByVal id As Integer, ByVal pParam As IntPtr, ByVal nStatus As Integer)

#End Region

    ''' <summary>
    ''' Shared by every instance: the index is the native control ID, and True means some live
    ''' instance owns that ID. m_nMaxNum is the number of slots scanned and the count last given to
    ''' FootyRedim.
    ''' </summary>
    Private Shared m_bCreated() As Boolean
    Private Shared m_nMaxNum As Integer
    ''' <summary>
    ''' This instance's ID, fixed in the constructor and passed as the first argument of every
    ''' native call.
    ''' </summary>
    Private m_nID As Integer
    Private m_strFontName As String
    Private m_nFontSize As Integer

    ''' <summary>
    ''' Used both as the parent window handed to FootyCreate and as the control that the context
    ''' menu is positioned against.
    ''' </summary>
    Private m_ctrlOwner As System.Windows.Forms.Control
    Private m_menuContext As System.Windows.Forms.ContextMenu

    ''' <summary>
    ''' Field initializers run before the constructor body, so all six delegates exist by the time
    ''' they are registered.
    ''' </summary>
    Private m_fnCaretMove As FuncCaretMove = AddressOf OnCaretMove
    Private m_fnContext As FuncContext = AddressOf OnContext
    Private m_fnChange As FuncChange = AddressOf OnChange
    Private m_fnSelChange As FuncSelChange = AddressOf OnSelChange
    Private m_fnInsChange As FuncInsChange = AddressOf OnInsChange
    Private m_fnMouseMove As FuncMouseMove = AddressOf OnMouseMove

    ''' <summary>
    ''' Holds 1 or 0, never a Boolean, because it goes straight into the native bRedraw arguments.
    ''' </summary>
    Private m_nAutoRedraw As Integer

    ''' <summary>
    ''' ID assignment, traced: the first instance takes 0 with m_nMaxNum = 1. A second instance
    ''' finds slot 0 taken at the last index, so it takes ID 1, sets m_nMaxNum to 2 and calls
    ''' FootyRedim(2). If the first instance is then disposed, a third instance finds slot 0 free
    ''' and reuses it without growing.
    ''' </summary>
    Public Sub New(ByVal Owner As System.Windows.Forms.Control, ByVal x As Integer, ByVal y As Integer, ByVal dx As Integer, ByVal dy As Integer)
        ' An unallocated shared array marks the very first instance; that path takes ID 0 directly
        ' and makes no FootyRedim call.
        If IsNothing(m_bCreated) Then
            ' ReDim with upper bound 1 makes two elements, but m_nMaxNum is 1, so only index 0 is
            ' scanned; the later ReDim Preserve to bound 1 keeps that same size.
            ReDim m_bCreated(1)
            m_bCreated(0) = True
            m_nID = 0
            m_nMaxNum = 1
        Else
            ' Later instances scan the known slots and take the first free one. When the last
            ' index is reached with none free, this instance gets the next new ID, the table grows
            ' to hold it, and FootyRedim enlarges the native table to m_nMaxNum entries.
            For nID As Integer = 0 To m_nMaxNum - 1
                ' The free-slot test comes before the growth test, so a free slot at the last
                ' index is taken and Exit For skips the growth step.
                If m_bCreated(nID) = False Then
                    m_nID = nID
                    m_bCreated(nID) = True
                    Exit For
                End If

                If nID = m_nMaxNum - 1 Then
                    m_nID = m_nMaxNum
                    m_nMaxNum += 1
                    ' ReDim Preserve keeps the earlier flags. The For upper bound was evaluated
                    ' once when the loop began, so raising m_nMaxNum does not extend the scan, and
                    ' the loop ends after this pass.
                    ReDim Preserve m_bCreated(m_nID)
                    m_bCreated(m_nID) = True
                    FootyRedim(m_nMaxNum)
                End If
            Next nID
        End If

        m_ctrlOwner = Owner
        ' Reading Owner.Handle makes Windows Forms create the owner's window if it has none yet;
        ' the native control is placed at x, y with size dx by dy in that window.
        FootyCreate(m_nID, Owner.Handle.ToInt32, x, y, dx, dy)
        ' Callbacks are registered against m_nID, so they follow FootyCreate for that ID. pParam
        ' stays zero because each delegate is bound to this instance, and the handlers need no
        ' context pointer. The delegates live in fields, as the native side keeps only pointers.
        FootyEventCaretMove(m_nID, m_fnCaretMove, IntPtr.Zero)
        FootyEventContextMenu(m_nID, m_fnContext, IntPtr.Zero)
        FootyEventChange(m_nID, m_fnChange, IntPtr.Zero)
        FootyEventSelChange(m_nID, m_fnSelChange, IntPtr.Zero)
        FootyEventInsChange(m_nID, m_fnInsChange, IntPtr.Zero)
        FootyEventMouseMove(m_nID, m_fnMouseMove, IntPtr.Zero)

        ' Redraw is on by default, so each setter repaints immediately until AutoRedraw is set to
        ' False.
        m_nAutoRedraw = 1

        ' These defaults are only recorded here and nothing is sent to the native control, so
        ' FontName and FontSize report them until a setter or FontDialog runs.
        m_strFontName = "ＭＳ ゴシック"
        m_nFontSize = 11

        ' With no menu set, OnContext does nothing when the native control asks for a context
        ' menu.
        m_menuContext = Nothing
    End Sub

    ''' <summary>
    ''' Frees the native control and marks the slot free so the next constructor can reuse the ID.
    ''' m_nMaxNum is not reduced, so the native table keeps its size.
    ''' </summary>
    Public Sub Dispose()
        FootyDelete(m_nID)
        m_bCreated(m_nID) = False
    End Sub
#Region "FootyTextops"
    Public Property Text() As String
        Get
            ' Capacity is TextLength plus one for the terminator that the native side writes into
            ' the buffer.
            Dim pOut As New System.Text.StringBuilder(Me.TextLength + 1)

            ' A failed read returns an empty string, which a caller cannot tell apart from an
            ' empty document.
            If FootyGetText(m_nID, pOut, LineType.RETLINE_AUTO) = F_RET_OK Then
                Return pOut.ToString
            Else
                Return ""
            End If
        End Get
        Set(ByVal Value As String)
            ' The native result is discarded, so the setter reports no failure.
            FootySetText(m_nID, Value)
        End Set
    End Property

    Public ReadOnly Property TextLength() As Integer
        Get
            Return FootyGetTextLength(m_nID)
        End Get
    End Property

    Public Property SelText() As String
        Get
            Dim seLen As Integer
            Dim pOut As System.Text.StringBuilder

            ' SelLength gives -1 only when FootyGetSelB reports an out-of-range ID; that case
            ' returns "" without calling FootyGetSelText.
            seLen = SelLength
            If seLen = -1 Then
                Return ""
            End If

            ' For a selection from position 3 to 8, seLen is 5 and the buffer capacity is 6.
            pOut = New System.Text.StringBuilder(seLen + 1)
            If FootyGetSelText(m_nID, pOut) = F_RET_OK Then
                Return pOut.ToString
            Else
                Return ""
            End If
        End Get
        Set(ByVal Value As String)
            FootySetSelText(m_nID, Value)
        End Set
    End Property

    Public ReadOnly Property Lines() As Integer
        Get
            Return FootyGetLines(m_nID)
        End Get
    End Property

    ''' <summary>
    ''' As the Default property it can be read as ctrl(n). The result is the string FootyGetLineData
    ''' returns; LineLength, a second native call, only pre-sizes the builder that copies it.
    ''' </summary>
    Default Public ReadOnly Property LineData(ByVal line As Integer) As String
        Get
            Dim pOut As System.Text.StringBuilder
            pOut = New System.Text.StringBuilder(LineLength(line) + 1)
            pOut.Append(FootyGetLineData(m_nID, line))

            Return pOut.ToString
        End Get
    End Property

    Public ReadOnly Property LineLength(ByVal line As Integer) As Integer
        Get
            Return FootyGetLineLen(m_nID, line)
        End Get
    End Property

#End Region

#Region "FootyPosition"

    Public ReadOnly Property SelLength() As Integer
        Get
            Dim sPos As Integer
            Dim ePos As Integer

            ' Only F_RET_OUTID is treated as an error. Any other failure leaves both locals at 0,
            ' so the result is 0. A selection from 4 to 10 gives 6.
            If FootyGetSelB(m_nID, sPos, ePos) = F_RET_OUTID Then
                Return -1
            End If

            Return ePos - sPos
        End Get
    End Property

    ''' <summary>
    ''' The getter and setter each read the current selection first. Setting SelStart to 5 while the
    ''' selection is 2 to 9 calls FootySetSelB with 5 and 9, so the end is kept.
    ''' </summary>
    Public Property SelStart() As Integer
        Get
            Dim pStart As Integer
            Dim pEnd As Integer

            FootyGetSelB(m_nID, pStart, pEnd)
            Return pStart
        End Get
        Set(ByVal Value As Integer)
            Dim pStart As Integer
            Dim pEnd As Integer

            FootyGetSelB(m_nID, pStart, pEnd)
            FootySetSelB(m_nID, Value, pEnd)
        End Set
    End Property

    ''' <summary>
    ''' The mirror of SelStart: setting SelEnd to 12 on a selection from 2 to 9 calls FootySetSelB
    ''' with 2 and 12, so the start is kept.
    ''' </summary>
    Public Property SelEnd() As Integer
        Get
            Dim pStart As Integer
            Dim pEnd As Integer

            FootyGetSelB(m_nID, pStart, pEnd)
            Return pEnd
        End Get
        Set(ByVal Value As Integer)
            Dim pStart As Integer
            Dim pEnd As Integer

            FootyGetSelB(m_nID, pStart, pEnd)
            FootySetSelB(m_nID, pStart, Value)
        End Set
    End Property

    ''' <summary>
    ''' CaretPos and CaretLine are read and written by separate native calls, so setting one leaves
    ''' the other to the native control.
    ''' </summary>
    Public Property CaretPos() As Integer
        Get
            Return FootyGetCaretPos(m_nID)
        End Get
        Set(ByVal Value As Integer)
            FootySetCaretPos(m_nID, Value)
        End Set
    End Property

    Public Property CaretLine() As Integer
        Get
            Return FootyGetCaretLine(m_nID)
        End Get
        Set(ByVal Value As Integer)
            FootySetCaretLine(m_nID, Value)
        End Set
    End Property

#End Region

#Region "FootyFontops"
    ''' <summary>
    ''' The field is updated before the call and is kept even if the native call fails, because
    ''' FootySetFont's result is not checked; the cached size is sent along with the name.
    ''' </summary>
    Public Property FontName() As String
        Get
            Return m_strFontName
        End Get
        Set(ByVal Value As String)
            m_strFontName = Value
            FootySetFont(m_nID, Value, m_nFontSize, m_nAutoRedraw)
        End Set
    End Property

    Public Property FontSize() As Integer
        Get
            Return m_nFontSize
        End Get
        Set(ByVal Value As Integer)
            ' The value is sent as FootySetFont's point argument, together with the cached name.
            m_nFontSize = Value
            ' In parentheses the field goes as a copy: Mono writes a Declare's String argument
            ' back after the call, cut short when the name is not plain ASCII.
            FootySetFont(m_nID, (m_strFontName), m_nFontSize, m_nAutoRedraw)
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Returns the native control's own window handle, not the owner's.
    ''' </summary>
    Public ReadOnly Property hWnd() As IntPtr
        Get
            Return FootyGetWnd(m_nID)
        End Get
    End Property

    ''' <summary>
    ''' Write-only: the native control's visibility cannot be read back through this class. True
    ''' sends 1 and False sends 0.
    ''' </summary>
    Public WriteOnly Property Visible() As Boolean
        Set(ByVal Value As Boolean)
            If Value Then
                FootySetVisible(m_nID, 1)
            Else
                FootySetVisible(m_nID, 0)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Only stored here; OnContext shows it when the native context-menu callback fires.
    ''' </summary>
    Public Property ContextMenu() As System.Windows.Forms.ContextMenu
        Get
            Return m_menuContext
        End Get
        Set(ByVal Value As System.Windows.Forms.ContextMenu)
            m_menuContext = Value
        End Set
    End Property

#Region "FootyColorops"
    ''' <summary>
    ''' Indexed by line number, and each read or write is a native call for that line.
    ''' </summary>
    Public Property LineMark(ByVal line As Integer) As LineMarkType
        Get
            Return CType(FootyGetMark(m_nID, line), LineMarkType)
        End Get
        Set(ByVal Value As LineMarkType)
            FootySetMark(m_nID, line, Value, m_nAutoRedraw)
        End Set
    End Property

    ''' <summary>
    ''' The color is packed by GetColorInt and written for the chosen element, with a repaint only
    ''' while AutoRedraw is on.
    ''' </summary>
    Public WriteOnly Property MarkColor(ByVal nMark As MarkColType) As System.Drawing.Color
        Set(ByVal Value As System.Drawing.Color)
            FootySetColor(m_nID, nMark, GetColorInt(Value), m_nAutoRedraw)
        End Set
    End Property

    Public WriteOnly Property MarkColor(ByVal nMark As MarkType) As System.Drawing.Color
        Set(ByVal Value As System.Drawing.Color)
            FootySetColor(m_nID, nMark, GetColorInt(Value), m_nAutoRedraw)
        End Set
    End Property

    ''' <summary>
    ''' Only MarkType members can be shown or hidden; MarkColType has no visibility overload.
    ''' </summary>
    Public WriteOnly Property MarkVisible(ByVal nMark As MarkType) As Boolean
        Set(ByVal Value As Boolean)
            If Value Then
                FootySetMarkVisible(m_nID, nMark, 1, m_nAutoRedraw)
            Else
                FootySetMarkVisible(m_nID, nMark, 0, m_nAutoRedraw)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Changes only the flag that later calls send, with no repaint when it is switched back on;
    ''' call Refresh to bring the display up to date.
    ''' </summary>
    Public Property AutoRedraw() As Boolean
        Get
            If m_nAutoRedraw = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            If Value Then
                m_nAutoRedraw = 1
            Else
                m_nAutoRedraw = 0
            End If
        End Set
    End Property
#End Region

    ''' <summary>
    ''' True sends 1 to allow editing and False sends 0; the result is not checked.
    ''' </summary>
    Public WriteOnly Property Writable() As Boolean
        Set(ByVal Value As Boolean)
            If Value Then
                FootyWriteEnable(m_nID, 1)
            Else
                FootyWriteEnable(m_nID, 0)
            End If
        End Set
    End Property

#Region "Event"

    ''' <summary>
    ''' Runs inside the native callback and raises CaretMove with the status cast to
    ''' CaretMoveStatus.
    ''' </summary>
    Private Sub OnCaretMove(ByVal id As Integer, ByVal pParam As IntPtr, ByVal nStatus As Integer)
        RaiseEvent CaretMove(CType(nStatus, CaretMoveStatus))
    End Sub

    Private Sub OnContext(ByVal id As Integer, ByVal pParam As IntPtr)

        If Not IsNothing(m_menuContext) Then
            ' Cursor.Position is in screen coordinates, while ContextMenu.Show expects a point
            ' relative to the control it is given, so the position is converted to the owner's
            ' client coordinates first.
            Dim p As System.Drawing.Point = m_ctrlOwner.PointToClient(System.Windows.Forms.Cursor.Position)
            m_menuContext.Show(m_ctrlOwner, p)
        End If

    End Sub

    Private Sub OnChange(ByVal id As Integer, ByVal pParam As IntPtr, ByVal nStatus As Integer)
        RaiseEvent TextChanged(CType(nStatus, ChangeStatus))
    End Sub

    Private Sub OnSelChange(ByVal id As Integer, ByVal pParam As IntPtr)
        RaiseEvent SelectChanged()
    End Sub

    Private Sub OnInsChange(ByVal id As Integer, ByVal pParam As IntPtr, ByVal nStatus As Integer)
        ' The insert status is raised as a raw integer, since no enum is defined for it.
        RaiseEvent InsertChanged(nStatus)
    End Sub

    Private Sub OnMouseMove(ByVal id As Integer, ByVal pParam As IntPtr, ByVal nStatus As Integer)
        RaiseEvent MouseMove(CType(nStatus, MouseMoveStatus))
    End Sub

#End Region

    ''' <summary>
    ''' Like the other Boolean wrappers below, any native code other than F_RET_OK, including the
    ''' specific error codes, becomes False.
    ''' </summary>
    Public Function SetFocus() As Boolean
        If FootySetFocus(m_nID) = F_RET_OK Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' The arguments mean the same as in the constructor: position x, y and size dx by dy within
    ''' the owner.
    ''' </summary>
    Public Function Move(ByVal x As Integer, ByVal y As Integer, ByVal dx As Integer, ByVal dy As Integer) As Boolean
        If FootySetPos(m_nID, x, y, dx, dy) = F_RET_OK Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Function Refresh() As Boolean
        If FootyRefresh(m_nID) = F_RET_OK Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Function Copy() As Boolean
        If FootyCopy(m_nID) = F_RET_OK Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Function Cut() As Boolean
        If FootyCut(m_nID) = F_RET_OK Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Function Paste() As Boolean
        If FootyPaste(m_nID) = F_RET_OK Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' GetMetrics with F_GM_UNDOREM can be used to check whether an undo step remains before
    ''' calling this.
    ''' </summary>
    Public Function Undo() As Boolean
        If FootyUndo(m_nID) = F_RET_OK Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Function Redo() As Boolean
        If FootyRedo(m_nID) = F_RET_OK Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Function Indent() As Boolean
        If FootyIndent(m_nID) = F_RET_OK Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Function Unindent() As Boolean
        If FootyUnIndent(m_nID) = F_RET_OK Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Function SelectAll() As Boolean
        If FootySelectAll(m_nID) = F_RET_OK Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Function SetHighlight(ByVal strHighlight As String, ByVal bBS As Boolean) As Boolean
        ' CInt turns True into -1 and False into 0, so the native bBS receives -1 or 0, unlike the
        ' 1 or 0 sent by the other wrappers.
        If FootySetHighlight(m_nID, strHighlight, CInt(bBS), m_nAutoRedraw) = F_RET_OK Then
            Return True
        End If

        Return False
    End Function

    Public Function AddEmphasis(ByVal strWord1 As String, ByVal strWord2 As String, ByVal type As FootyCtrl.EmpType, ByVal color As System.Drawing.Color, ByVal nStatus As Integer, ByVal nLevel As Integer, Optional ByVal nPLevel As Integer = 0) As Boolean
        ' FootyAddEmphasis takes no redraw flag, so the repaint is done here through Refresh, and
        ' only after success with AutoRedraw on; Refresh's own result is ignored.
        If FootyAddEmphasis(m_nID, strWord1, strWord2, type, GetColorInt(color), nStatus, nLevel, nPLevel) = F_RET_OK Then
            If m_nAutoRedraw = 1 Then
                Refresh()
            End If

            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Without an As clause the function's type is Object, so callers receive a boxed Boolean.
    ''' </summary>
    Public Function ResetEmphasis()
        If FootyResetEmphasis(m_nID, m_nAutoRedraw) = F_RET_OK Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Function FontDialog() As Boolean
        Dim ret As Integer
        ' Capacity is LF_FACESIZE plus one, which is 33 characters, for the face name the dialog
        ' writes.
        Dim szFontName As New System.Text.StringBuilder(LF_FACESIZE + 1)

        ret = FootyFontDialog(m_nID, szFontName, m_nAutoRedraw)
        ' A non-negative result is taken as the chosen point size and cached with the name. A
        ' negative result, such as one of the F_RET codes, leaves both cached fields unchanged.
        If ret >= 0 Then
            m_strFontName = szFontName.ToString
            m_nFontSize = ret
            Return True
        Else
            Return False
        End If
    End Function
    Public Function SetMetrics(ByVal obj As SetMetType, ByVal num As Integer) As Boolean
        If FootySetMetrics(m_nID, obj, num, m_nAutoRedraw) = F_RET_OK Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Function GetMetrics(ByVal obj As GetMetType) As Integer
        ' The raw native value is returned, so a negative F_RET code cannot be told apart from a
        ' negative metric.
        Return FootyGetMetrics(m_nID, obj)
    End Function

    Public Function SetLapel(ByVal bLapel As Boolean, ByVal jpn As JpnType) As Boolean
        Dim res As Integer

        If bLapel Then
            ' The Boolean is sent as 1 or 0, while the JpnType value goes through unchanged as an
            ' integer from 0 to 3.
            res = FootySetLapel(m_nID, 1, jpn, m_nAutoRedraw)
        Else
            res = FootySetLapel(m_nID, 0, jpn, m_nAutoRedraw)
        End If

        If res = F_RET_OK Then
            Return True
        Else
            Return False
        End If
    End Function

    '/カラーの値をint型に変換する
    Private Function GetColorInt(ByVal color As System.Drawing.Color) As Integer
        ' Packs the color as &H00BBGGRR, the Win32 COLORREF layout, and drops alpha. For R = 255,
        ' G = 128, B = 0, the result is 255 + 128 * 256 = 33023 (&H80FF). The largest value, with
        ' all three channels at 255, is 16777215, which fits in an Integer.
        Dim nColor As Integer = 0

        nColor += CInt(color.B) * 256 * 256
        nColor += CInt(color.G) * 256
        nColor += CInt(color.R)

        Return nColor
    End Function

    ''' <summary>
    ''' Each event is raised by its On* handler from within the native callback, so the handlers run
    ''' before control returns to the native control.
    ''' </summary>
    Event TextChanged(ByVal nStatus As ChangeStatus)
    Event CaretMove(ByVal nStatus As CaretMoveStatus)
    Event SelectChanged()
    Event MouseMove(ByVal nStatus As MouseMoveStatus)
    Event InsertChanged(ByVal nStatus As Integer)

End Class
