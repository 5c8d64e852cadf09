' Base Windows form with default hooks that derived forms override: Init returns a 500 by 400
' size, and BeforeDisplay and BeforeUnload both return True. Init here ignores its arguments, so
' pApProgMgr and pProcessor stay Nothing unless a derived form assigns m_pApProgMgr and
' m_pProcessor. The constructor creates the input combo box and output text box lists. Load
' creates a fresh tooltip, and Closed disposes it. GetHelp chooses how to open help from the file
' name's extension.
Imports System.Drawing
Imports System.Drawing.Point
Imports System.Windows.Forms
Imports ESRI.PRIREFEN.ApCoreSystem
Imports ESRI.PRIREFEN.ApSystemBrowser
Imports System.Runtime.InteropServices

Namespace ESRI.PRIREFEN.ApFramework
''' <summary>
''' The ApForm class
''' </summary>
''' <remarks></remarks>
Partial Public Class ApForm
    Inherits System.Windows.Forms.Form

    'Help functions
    Public Declare Function WinHelp Lib "user32" Alias "WinHelpA" (ByVal hwnd As Integer, ByVal lpHelpFile As String, ByVal wCommand As Integer, ByVal dwData As Long) As Long
    ''' <summary>
    ''' Uses the same WinHelpA entry point as WinHelp, but passes dwData as a string so GetHelp can
    ''' send the topic text as a keyword.
    ''' </summary>
    Public Declare Function WinHelpSearch Lib "user32" Alias "WinHelpA" (ByVal hwnd As Integer, ByVal lpHelpFile As String, ByVal wCommand As Integer, ByVal dwData As String) As Long
    Public Declare Function ShellExecute Lib "shell32.dll" Alias "ShellExecuteA" (ByVal hwnd As IntPtr, ByVal lpOperation As String, ByVal lpFile As String, ByVal lpParameters As String, ByVal lpDirectory As String, ByVal nShowCmd As Integer) As Long

    Public Const K_CboApInput As String = "CBOAPINPUT"
    Public Const K_TxtApOutput As String = "TXTAPOUTPUT"
    Public Const K_LBLAPINPUT As String = "LBLAPINPUT"
    Public Const K_LBLAPOUTPUT As String = "LBLAPOUTPUT"
    Public MinInputWidth As Integer = 150
    Public MinLabelWidth As Integer = 100
    Public bOk As Boolean = False
    Public bCancelled As Boolean = False
    Public pToolTip As New ToolTip
    Protected sHelpTopic As String
    Protected sHelpFileName As String

    Protected m_pProcessor As ApInputProcessor
    Protected m_pApProgMgr As ApProgworkMgr
    Protected dFormParams As dCollection
    Public Shared s As String

    Public iGap As Integer = 8
    Public nCols As Integer = 1

    Public Overridable Function Init(ByVal dUserFormParams As dCollection,
                  ByVal pApProgMgrIn As ApProgworkMgr,
                  ByVal pProcessorIn As ApInputProcessor) As System.Drawing.Point
        ' The base version stores none of its three arguments and only returns the size the caller
        ' should give the form.
        Return New Point(500, 400)
    End Function

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

        m_cboInputs = New List(Of ComboBox)
        ' Creating both lists here means CboInputs and TxtOutputs are never Nothing after
        ' construction; they start empty.
        m_TxtOutputs = New List(Of TextBox)
    End Sub

    ''' <summary>
    ''' Called before displaying form
    ''' </summary>
    ''' <param name="dFormParams"></param>
    ''' <returns></returns>
    ''' <remarks>Do Work which needs background image not yet displayed in BeforeDisplay
    ''' but form is not yet visible until displayed
    ''' </remarks>
    Public Overridable Function BeforeDisplay(ByVal dFormParams As dCollection) As Boolean
        ' Returning True lets the form go on to display; a derived form returns False to report
        ' that preparation failed.
        Return True
    End Function
    ''' <summary>
    ''' Called before unloading form.
    ''' Expect subclassed form to implement this method.
    ''' </summary>
    ''' <param name="dFormParams_unload"></param>
    ''' <returns>{True | False} whether form is to unload where true = do unload</returns>
    ''' <remarks></remarks>
    Public Overridable Function BeforeUnload(Optional ByVal dFormParams_unload As dCollection = Nothing) As Boolean
        ' True allows the unload and False keeps the form open; the base form never blocks
        ' unloading.
        Return True
    End Function
    ''' <summary>
    ''' Handles Form_Load event to implement generic form functionality
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub ApForm_Load(
                    ByVal sender As System.Object,
                    ByVal e As System.EventArgs) Handles MyBase.Load
        ' Replaces the tooltip made by the field initializer, so every load starts with a new
        ' instance.
        pToolTip = New ToolTip
    End Sub
    ''' <summary>
    ''' Handles Form_Closed event to implement generic form functionality
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub ApForm_Closed(
                ByVal sender As System.Object,
                ByVal e As System.EventArgs) Handles MyBase.Closed
        If pToolTip IsNot Nothing Then pToolTip.Dispose()
        ' The field is Nothing after close, so any code that touches pToolTip after that must
        ' check for Nothing.
        pToolTip = Nothing
    End Sub


    Public ReadOnly Property pApProgMgr() As ApProgworkMgr
        Get
            Return m_pApProgMgr
        End Get
    End Property

    Public ReadOnly Property pProcessor() As ApInputProcessor
        Get
            Return m_pProcessor
        End Get
    End Property


    Public Property HelpTopic() As String
        Get
            Return sHelpTopic
        End Get
        Set(ByVal Value As String)
            sHelpTopic = Value
        End Set
    End Property

    Public Property HelpFileName() As String
        Get
            Return sHelpFileName
        End Get
        Set(ByVal Value As String)
            sHelpFileName = Value
        End Set
    End Property


    ''' <summary>
    ''' Empty arguments fall back to the HelpFileName and HelpTopic properties, so calling GetHelp()
    ''' with no arguments uses the form's stored help settings.
    ''' </summary>
    Protected Overridable Sub GetHelp(Optional ByVal sHelpFileNameIn As String = "", Optional ByVal sHelpTopicIn As String = "")
        If sHelpFileNameIn = "" Then
            sHelpFileNameIn = sHelpFileName
        End If
        If sHelpTopicIn = "" Then
            sHelpTopicIn = sHelpTopic
        End If

        If Not sHelpFileNameIn = "" Then 'if a filename is given

            If Trim(UCase(sHelpFileNameIn)).EndsWith(".HLP") Then
                ' The match ignores case and replaces every occurrence, so "Guide.hlp" becomes
                ' "Guide.CHM" and is then caught by the .CHM branch below.
                sHelpFileNameIn = Replace(sHelpFileNameIn, ".HLP", ".CHM", 1, -1, CompareMethod.Text)
            End If
            If Trim(UCase(sHelpFileNameIn)).EndsWith(".CHM") Then
                If Not Trim(sHelpTopicIn) = "" Then 'Show specific topic
                    Dim HwndHelp As IntPtr = 0
                    ' The topic is joined to the path with no separator, so the topic string must
                    ' carry its own separator.
                    Dim msg As String = sHelpFileNameIn & sHelpTopicIn
                    Dim res As Long = ApConfigG.HtmlHelp(HwndHelp, msg, 0, 0)
                Else
                    Dim HwndHelp As IntPtr = 0
                    Dim res As Long = ApConfigG.HtmlHelp(HwndHelp, sHelpFileNameIn, 0, 0)
                End If
            ElseIf InStr(UCase(sHelpFileNameIn), ".HLP") > 0 Then
                ' This branch is reached only when ".HLP" appears somewhere other than the end of
                ' the name, because names ending in .HLP were already changed to .CHM above.
                WinHelpSearch(0, sHelpFileNameIn, 261, sHelpTopicIn)
            Else
                Dim lngHwnd As Long = 0, lngShowCmd As Long
                lngHwnd = 0
                lngShowCmd = 1
                ' Any other file, such as a PDF or a web page, is opened with the shell's "open"
                ' verb and show command 1.
                ShellExecute(lngHwnd, "open", sHelpFileNameIn, vbNullString, vbNullString, lngShowCmd)
            End If
        Else
            ' With no file name at all, the topic text itself is shown to the user, even when it
            ' is empty.
            MsgBox(sHelpTopicIn)
        End If

    End Sub

    Public ReadOnly Property CboInputs() As List(Of ComboBox)
        Get
            ' Returns the form's own list rather than a copy, so callers that add or remove
            ' controls change what the form holds.
            Return m_cboInputs
        End Get
    End Property
    Private m_cboInputs As List(Of ComboBox)
    Public ReadOnly Property TxtOutputs() As List(Of TextBox)
        Get
            Return m_TxtOutputs
        End Get
    End Property
    Private m_TxtOutputs As List(Of TextBox)
End Class

End Namespace
