Module modHelp
    '
    '  htmlhelp97.vb
    '
    '--------------------------------------------------------------------------------
    'include tagHH_TAB_ and tagHH_SYNCINFO types
    'included all possible actions from hh__RESERVED.h

    'Windows constants
    Private Enum Actions
        ''' <summary>
        ''' Members take values from 0 upward in the order written, so HHACT_TAB_CONTENTS is 0 and
        ''' HHACT_NOTES is 22. Inserting or reordering a member shifts every value after it.
        ''' </summary>
        HHACT_TAB_CONTENTS
        HHACT_TAB_INDEX
        HHACT_TAB_SEARCH
        HHACT_TAB_HISTORY
        HHACT_TAB_FAVORITES
        HHACT_EXPAND
        HHACT_CONTRACT
        HHACT_BACK
        HHACT_FORWARD
        HHACT_STOP
        HHACT_REFRESH
        HHACT_HOME
        HHACT_SYNC
        HHACT_OPTIONS
        HHACT_PRINT
        HHACT_HIGHLIGHT
        HHACT_CUSTOMIZE
        HHACT_JUMP1
        HHACT_JUMP2
        HHACT_ZOOM
        HHACT_TOC_NEXT
        HHACT_TOC_PREV
        HHACT_NOTES
        ''' <summary>
        ''' HHACT_LAST_ENUM is 23, one past the last real action, so it equals the number of actions
        ''' above it.
        ''' </summary>
        HHACT_LAST_ENUM
    End Enum
    'system definition of HH_WINTYPE
    '   structure for passing window properties
    '   Type [as HH_WIN_TYPE] {is a HH_WINTYPE struct}
    '   rcWindowPos [as RECT] {is a RECT struct}
    '      [in] by default this is rcHTML ... Set with USE_HH_WINTYPE!
    '   tabOrder [as byte] {>> you can get and set this}
    '   *Do not directly assign values to rcMinSize or rcHTML*
    '
    Public Structure HH_WINTYPE
        Public cbStruct As Integer                                     ' size of this structure
        Public fUniCodeStrings As Boolean                              ' TRUE if all strings are unicode
        Public pszType As String                                       ' Name of a helpwindow type
        Public fsValidMembers As Object                                ' Bitflags for which
        ' members of this
        ' structure should be used
        ' (allows for extensibility
        ' in future)
        Public fsWinProperties As Object                               ' Properties/attributes
        ' of the window (not
        ' including those group
        ' reported by Windows' GetWindowInfo
        Public pszCaption As String                                    ' Window title
        Public dwStyles As Object                                      ' Stendard Windows style flags for window
        Public dwExStyles As Object                                    ' Extended Windows style flags for window
        Public rcWindowPos As RECT              ' Position of window
        Public nShowState As Integer                                   ' show state (e.g., SW_SHOW)
        Public hwndHelp As Object                                      ' window handle (Set by CreateWindowEx)
        Public hwndCaller As Object                                    ' who called this window
        '
        ' Tri-pane window information
        '
        Public hwndToolBar As Object                                   ' toolbar window in tri-pane
        Public hwndNavigation As Object                                ' Navigation window in tri-pane
        Public hwndHTML As Object                                      ' window displaying HTML in tri-pane
        Public iNavWidth As Integer                                    ' width of navigation window
        Public rcHTML As RECT                   ' HTML window coordinates in tri-pane window
        '
        ' Window's Navigation Pane information
        '
        Public pszToc As String                                        ' Table of contents file[s] (UNICODE)
        Public pszIndex As String                                      ' Index file[s] (UNICODE)
        Public pszFile As String                                       ' Default page to display in tri-pane window (UNICODE)
        Public pszHome As String                                       ' home page for the window (Unicode)
        Public fsToolBarFlags As Object                                ' flags controting the appearance of the toolbar
        Public fNotExpanded As Boolean                                 ' TRUE/FALSE: contract/expand tri-pane window
        Public curNavType As Integer                                   ' UI to display in the navigational pane
        Public tabpos As Integer                                       ' HHWIN_NAVTAB_TOP, HHWIN_NAVTAB_LEFT, or HHWIN_NAVTAB_BOTTOM
        Public idNotify As Integer                                     ' ID sent to
        ''' <summary>
        ''' A new HH_WINTYPE leaves this array as Nothing, so it must be ReDim'd before any element
        ''' is read or written.
        ''' </summary>
        Public tabOrder() As Byte                                      ' tab order:'<< original: Byte tabOrder[HH_MAX_TABS + 1];
        Public cHistory As Integer                                     ' number of history items to keep (default is 30)
        Public pszJump1 As String                                      ' text for Button Next (Unicode)
        Public pszJump2 As String                                      ' text for Button Prev (Unicode)
        Public pszUrlJump1 As String                                   ' URL for Button Next (Unicode)
        Public pszUrlJump2 As String                                   ' URL for Button Prev (Unicode)
        Public rcMinSize As RECT                ' Minimum size for window (<<was POINT)
        Public cbInfoTypes As Integer                                  ' size of the information-types array
    End Structure
    Private Enum IT
        ''' <summary>
        ''' Values run 0, 1, 2 in declaration order, the same rule as the other enums here.
        ''' </summary>
        IT_INCLUSIVE
        IT_EXCLUSIVE
        IT_HIDDEN
    End Enum
    Private Enum NavTabs
        HHWIN_NAVTAB_TOP
        HHWIN_NAVTAB_LEFT
        HHWIN_NAVTAB_BOTTOM
    End Enum
    '
    ' types of navigation windows
    '
    Private Enum NavigationTypes
        HHWIN_NAVTYPE_TOC
        HHWIN_NAVTYPE_INDEX
        HHWIN_NAVTYPE_SEARCH
        HHWIN_NAVTYPE_BOOKMARKS
        HHWIN_NAVTYPE_HISTORY
    End Enum

    Public Structure RECT
        Public Left As Long
        Public Top As Long
        Public Right As Long
        Public Bottom As Long
    End Structure

    '
    ' HWL_PACKAGE controls
    '
    Private Enum Tabs
        HH_TAB_CONTENTS
        HH_TAB_INDEX
        HH_TAB_SEARCH
        HH_TAB_BOOKMARKS
        HH_TAB_HISTORY
    End Enum

    Public Structure HH_IDPAIR ' object for control-to-helptopic identification
        Private dwControlId As Long  ' control ID
        Private dwTopicId As Long ' context ID
    End Structure

    ''
    '' HH_AKLINK -- For HH_KEYWORD_LOOKUP
    ''
    Public Structure tagHH_AKLINK
        Dim cbStruct As Integer     '' sizeof this structure
        Dim fReserved As Boolean    '' must be FALSE (really!)
        Dim pszKeywords As String   '' semi-colon separated keywords
        Dim pszUrl As String        '' URL to jump to if no keywords found
        Dim pszMsgText As String    '' Message text to display in MessageBox if pszUrl is not found
        Dim pszMsgTitle As String   '' Message text to display in MessageBox if pszUrl is not found
        Dim pszWindow As String     '' Window to display URL in
        Dim fIndexOnFail As Boolean '' Displays index if keyword lookup fails.
    End Structure

    Public Structure tagHH_POPUP
        Dim cbStruct As Integer ' sizeof this structure
        Dim hinst As Object    ' instance handle for string resource
        Dim idString As Object        ' string resource id, or text id
        Dim pszText As String    ' used if idString is zero
        Dim Pt As Integer        ' top center of popup window
        Dim rcMargins As RECT       ' amount of space between edges of window
        ' and text, [ x = left/right, y = top/bottom]
        Dim pszFont As String    ' facename, point size, char set, BOLD ITALIC UNDERLINE
    End Structure

    '' HH_SET_INFOTYPE
    Structure tagHH_SET_INFOTYPE
        Dim cbStruct As Integer      '' Size of structure in bytes
        Dim pszCatName As String     '' Name of the category name, Unicode string.
        Dim pszInfoTypeName As String ''Name of the Information type, Unicode string.
    End Structure

    '' HH_DISPLAY_SEARCH
    Structure tagHH_FTS_QUERY
        Private cbStruct As Integer   '' Sizeof structure in bytes.
        Private fUniCodeStrings As Boolean ''  TRUE if all strings are unicode.
        Private pszSearchQuery As String    ''  String containing the search query.
        Private iProximity As Long    ''  Word proximity.
        Private fStemmedSearch As Boolean ' TRUE for StemmedSearch only
        Private fTitleOnly As Boolean  ' TRUE for Title search only
        Private fExecute As Boolean ' TRUE to initiate the search
        Private pszWindow As String '' window to display in
    End Structure

    Public Structure tagHHN_NOTIFY
        Dim hdr As Object
        Dim pszUrl As String
    End Structure
    Public Structure tagHH_ENUM_CAT '' for callback function
        Dim cbStruct As Integer
        Dim pszCatName As String
        Dim pszCatDescription As String
    End Structure
    'object to enumerate info types
    Public Structure tagHH_ENUM_IT '' for callback function
        Dim cbStruct As Integer
        Dim iType As Integer
        Dim pszCatName As String
        Dim pszITName As String
        Dim pszITDescription As String
    End Structure
    Public Structure tagHHNTRACK
        Private hdr As Object
        Private pszCurUrl As String
        Private idAction As Integer
        Private phhWinType As HH_WINTYPE
    End Structure

    '---from hh.h
    Private Const HH_HELP_CONTEXT As Integer = &HF ' display mapped numeric value in dwData
    Private Const HH_TP_HELP_WM_HELP As Integer = &H11 ' text popup help, same as WinHelp HELP_WM_HELP
    ''' <summary>
    ''' HH_DISPLAY_TOPIC and HH_HELP_FINDER are both 0, so a literal 0 passed as the command means
    ''' either of them.
    ''' </summary>
    Private Const HH_DISPLAY_TOPIC As Integer = &H0
    'HELP COMMANDS
    Private Const HH_HELP_FINDER As Integer = &H0 ' WinHelp equivalent
    Private Const HH_DISPLAY_TOC As Integer = &H1 ' not currently implemented
    Private Const HH_DISPLAY_INDEX As Integer = &H2 ' not currently implemented
    Private Const HH_DISPLAY_SEARCH As Integer = &H3 ' not currently implemented
    Private Const HH_SET_WIN_TYPE As Integer = &H4
    Private Const HH_GET_WIN_TYPE As Integer = &H5
    Private Const HH_GET_WIN_HANDLE As Integer = &H6
    Private Const HH_ENUM_INFO_TYPE As Integer = &H7 ' Get Info type name, call with NULL to retreive
    ' HH_INFOTYPE items numeric value returned
    Private Const HH_SET_INFO_TYPE As Integer = &H8
    Private Const HH_SYNC As Integer = &H9
    Private Const HH_ADD_NAV_UI As Integer = &HA
    Private Const HH_ADD_BUTTON As Integer = &HB
    Private Const HH_GETBROWSER_APP As Integer = &HC
    Private Const HH_KEYWORD_LOOKUP As Integer = &HD
    Private Const HH_DISPLAY_TEXT_POPUP As Integer = &HE ' display string resource id or text in a popup window
    Private Const HH_TP_HELP_CONTEXTMENU As Integer = &H10 ' text popup help, same as WinHelp HELP_CONTEXTMENU
    Private Const HH_CLOSE_ALL As Integer = &H12 ' close all windows opened directly or indirectly by the caller
    Private Const HH_ALINK_LOOKUP As Integer = &H13 ' ALink version of HH_KEYWORD_LOOKUP
    Private Const HH_GET_LAST_ERROR As Integer = &H14 ' not currently implemented // See HHERROR.h
    Private Const HH_ENUM_CATEGORY As Integer = &H15  ' Get category name, call with NULL to retreive
    '  HH_CATEGORY items numeric value returned
    Private Const HH_ENUM_CATEGORY_IT As Integer = &H16 ' Get Information type names for the specified
    '  HH_CATEGORY numeric value, call with NULL
    '  to retreive
    '  HH_INFOTYPE items numeric value returned
    Private Const HH_RESET_IT_FILTER As Integer = &H17 ' Clear the info type filter of all info types.
    Private Const HH_SET_INCLUSIVE_FILTER As Integer = &H18 ' set inclusive filtering method for untyped topics
    ' to be included in display
    Private Const HH_SET_EXCLUSIVE_FILTER As Integer = &H19 ' set exclusive filtering method for untyped topics
    ' to be included in display
    Private Const HH_SET_GUID As Integer = &H1A
    Private Const HH_INTERNAL As Integer = &HFF ' not intended for use by apps at this time... internal use
    '  for now
    'TOOLBAR BUTTON IDs
    '
    Private Const IDTB_EXPAND As Integer = 200
    Private Const IDTB_CONTRACT As Integer = 201
    Private Const IDTB_STOP As Integer = 202
    Private Const IDTB_REFRESH As Integer = 203
    Private Const IDTB_BACK As Integer = 204
    Private Const IDTB_HOME As Integer = 205
    Private Const IDTB_SYNC As Integer = 206
    Private Const IDTB_PRINT As Integer = 207
    Private Const IDTB_OPTIONS As Integer = 208
    Private Const IDTB_FORWARD As Integer = 209
    Private Const IDTB_NOTES As Integer = 210
    Private Const IDTB_BROWSE_FWD As Integer = 211
    Private Const IDTB_BROWSE_BACK As Integer = 212
    Private Const IDTB_CONTENTS As Integer = 213
    Private Const IDTB_INDEX As Integer = 214
    Private Const IDTB_SEARCH As Integer = 215
    Private Const IDTB_HISTORY As Integer = 216
    Private Const IDTB_BOOKMARKS As Integer = 217
    Private Const IDTB_JUMP1 As Integer = 218
    Private Const IDTB_JUMP2 As Integer = 219
    ''' <summary>
    ''' The IDs run from 200 to 224 with 220 left out, so they cannot be treated as one unbroken
    ''' range.
    ''' </summary>
    Private Const IDTB_CUSTOMIZE As Integer = 221
    Private Const IDTB_ZOOM As Integer = 222
    Private Const IDTB_TOC_NEXT As Integer = 223
    Private Const IDTB_TOC_PREV As Integer = 224
    Private Const HH_MAX_TABS As Integer = 19  ' maximum number of tabs
    Private Const HH_FTS_DEFAULT_PROXIMITY As Integer = (-1)
    'show window states
    Private Const SW_MAXIMIZE As Integer = 3
    Private Const SW_MINIMIZE As Integer = 6
    Private Const SW_NORMAL As Integer = 1
    Private Const SW_SHOW As Integer = 5
    'C declaration:
    'hModule = HtmlHelp( hWndCaller, pszFile, uCommand, dwData ) ;
    Private Declare Function htmlhelp Lib "hhctrl.ocx" Alias "HtmlHelpA" _
        (ByVal hwnd As IntPtr, _
        ByVal lpHelpFile As String, _
        ByVal wCommand As Integer, _
        ByVal dwData As IntPtr) As IntPtr
    '
    Public Sub use_HH_WINTYPE()
        ' HH_WINTYPE is a value type. This local copy and its array are dropped when the Sub
        ' returns.
        Dim wt As New HH_WINTYPE
        'redim the array because this allows it to be set
        ReDim wt.tabOrder(HH_ENUM_CATEGORY - 1)
    End Sub

    '-----------------------------------
    Public Function SetHTMLHelpStrings() As String
        use_HH_WINTYPE()
        Dim strPrefix As String
        Dim strFile As String
        strPrefix = System.AppDomain.CurrentDomain.BaseDirectory
        ' BaseDirectory may or may not end in a backslash. Both branches give exactly one
        ' separator, so "C:\AddIn\" and "C:\AddIn" each become "C:\AddIn\pmaHelp.chm".
        If Right(strPrefix, 1) = "\" Then   'yes it is a backslash
            strFile = strPrefix & "pmaHelp.chm"
        Else
            strFile = strPrefix & "\pmaHelp.chm"
        End If
        Return strFile
    End Function

    ''' <summary>
    ''' Opens the help file with HH_DISPLAY_TOC. No topic is needed, so dwData is 0.
    ''' </summary>
    Public Sub HTMLHelpContents()
        Dim lngHwnd As Long
        Dim str As String
        ' The spreadsheet window's handle is the caller window, so the help window opens owned by
        ' it.
        lngHwnd = Globals.ThisAddIn.Application.Hwnd

        str = SetHTMLHelpStrings()
        htmlhelp(lngHwnd, str, HH_DISPLAY_TOC, 0)

    End Sub

    ''' <summary>
    ''' Opens the help file with HH_DISPLAY_INDEX. This call also passes 0 as dwData.
    ''' </summary>
    Public Sub HTMLHelpIndex()
        Dim lngHwnd As Long
        Dim str As String
        lngHwnd = Globals.ThisAddIn.Application.Hwnd

        str = SetHTMLHelpStrings()
        htmlhelp(lngHwnd, str, HH_DISPLAY_INDEX, 0)

    End Sub

    ''' <summary>
    ''' Sends HH_HELP_CONTEXT with the topic text converted to a number, as HTMLShowID does for an
    ''' ID that the help file maps.
    ''' </summary>
    Public Sub HTMLShowTopic(ByVal strTopic As String)
        Dim lngHwnd As Long
        Dim str As String
        lngHwnd = Globals.ThisAddIn.Application.Hwnd

        str = SetHTMLHelpStrings()
        ' CLng needs numeric text. "42" is sent as 42, while empty or non-numeric text throws
        ' InvalidCastException and a value outside the Long range throws OverflowException. In
        ' either case the viewer is never called.
        htmlhelp(lngHwnd, str, HH_HELP_CONTEXT, CLng(strTopic))
    End Sub
    ''' <summary>
    ''' Opens the topic that the help file's map ties to lngTopicID. The number is passed through
    ''' without being checked here.
    ''' </summary>
    Public Sub HTMLShowID(ByVal lngTopicID As Long)
        Dim lngHwnd As Long
        Dim str As String
        lngHwnd = Globals.ThisAddIn.Application.Hwnd

        str = SetHTMLHelpStrings()
        htmlhelp(lngHwnd, str, HH_HELP_CONTEXT, lngTopicID)
    End Sub
End Module
