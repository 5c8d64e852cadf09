' Places a combo box from a shared element-list form on an ArcGIS toolbar, and holds process-wide
' references to the extension's other forms. HMSElementList creates its form, publishes it through
' HMSConfig.FRM_HMSELEMENTLIST in OnCreate, and then reads that shared reference in hWnd and
' OnFocus, so OnCreate must run before either of them. OnCreate also loads the BrinoDor.xml
' configuration to find the help file and help topic. Each class after it wraps one Shared field,
' giving every command the same form instance; each field stays Nothing until some code assigns
' it.
Imports System.Runtime.InteropServices

Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Framework

Imports ESRI.PRIREFEN.ApFramework

'''-----------------------------------------------------------------------------
''' Project	 : ESRI.PRIREFEN.FendeTo
''' Class	 : HMSElementList
''' 
'''-----------------------------------------------------------------------------
'''	<summary>
'''	Initializes a new instance of the class.
'''	</summary>
<ComClass(HMSElementList.ClassId, HMSElementList.InterfaceId, HMSElementList.EventsId)> _
Public Class HMSElementList
    Inherits BaseCommand
    Implements ESRI.ArcGIS.SystemUI.IToolControl

#Region "Class Constants"

    Public Const ClassId As String = "129bffcb-40eb-4739-87a2-b72bb799d4e0"
    Public Const InterfaceId As String = "abfba931-a33a-44f7-acb6-771110aa110b"
    Public Const EventsId As String = "a2e0a9e1-70fe-4217-bcee-c27b7f2342c4"

#End Region

#Region "Class Instance Variables"

    Private m_app As ESRI.ArcGIS.Framework.IApplication
    Private m_helpTopic As String
    ''' <summary>
    ''' The form is built together with the command instance, but other code reaches it only after
    ''' OnCreate copies it into HMSConfig.
    ''' </summary>
    Private m_hmsElementListForm As New frmHMSElementList()

#End Region

#Region "Class Methods"

#Region "UI specific methods"

    ''' <summary>
    ''' Hands ArcGIS the combo box's window handle rather than the form's, so the toolbar embeds
    ''' only the drop-down. It dereferences HMSConfig.FRM_HMSELEMENTLIST, which throws
    ''' NullReferenceException if OnCreate has not yet set it.
    ''' </summary>
    Public ReadOnly Property hWnd() As Integer Implements ESRI.ArcGIS.SystemUI.IToolControl.hWnd
        Get
            Dim FormhWnd As Integer = HMSConfig.FRM_HMSELEMENTLIST.Handle.ToInt32
            Return HMSConfig.FRM_HMSELEMENTLIST.cboElements.Handle.ToInt32
        End Get
    End Property

    ''' <summary>
    ''' The body sets no value, so VB returns the Boolean default, False, for every bar type.
    ''' </summary>
    Public Function OnDrop(ByVal barType As ESRI.ArcGIS.SystemUI.esriCmdBarType) As Boolean Implements ESRI.ArcGIS.SystemUI.IToolControl.OnDrop
    End Function

    ''' <summary>
    ''' Each time focus arrives, the framework's ICompletionNotify replaces the one stored on the
    ''' shared form.
    ''' </summary>
    Public Sub OnFocus(ByVal complete As ESRI.ArcGIS.SystemUI.ICompletionNotify) Implements ESRI.ArcGIS.SystemUI.IToolControl.OnFocus
        HMSConfig.FRM_HMSELEMENTLIST.completionNotify = complete
    End Sub

#End Region

    Public Sub New()
        MyBase.New()
    End Sub

    Public Overrides Sub OnClick()
    End Sub

    ''' <summary>
    ''' Order matters here: the form is published and initialised first, and the configuration is
    ''' loaded before the help values are read from it.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        'Here you can get references to other application-level objects that should be available to your command/tool
        'You can also initialize anything your command/tool will need while it runs
        'However, do not access other ArcGIS components here (e.g. do not try to get another command/tool or toolbar in this method)
        m_app = hook

        ' Overwrites any form stored earlier, so if several instances run OnCreate the last one's
        ' form is the one shared.
        HMSConfig.FRM_HMSELEMENTLIST = m_hmsElementListForm
        HMSConfig.FRM_HMSELEMENTLIST.init()

        ' Captions are set here rather than in the constructor, so they stay empty until ArcGIS
        ' supplies a hook; m_name becomes ToolsCategory & "_Select HMS Element".
        m_category = HMSConfig.ToolsCategory
        m_caption = "Select HMS Element"
        m_message = "Select HMS Element"
        m_name = m_category & "_" & m_caption
        m_toolTip = "Select HMS Element"

        ' Loads the BrinoDor.xml configuration before ApConfig.helpFileName and
        ' ApConfig.apProgMgr are read in the lines below.
        ApConfig.initConfig("BrinoDor.xml", False, "Ap", 0, "")
        m_helpFile = ApConfig.helpFileName

        ' Looks up the "CreateHMSElements" function's parameter under the HMS config node, using
        ' resource string 102 as the parameter key and empty strings for the remaining arguments.
        m_helpTopic = ApConfig.apProgMgr.GetFunctionParam( _
                                           HMSConfig.HMSConfigNodeName, _
                                           "CreateHMSElements", _
                                           ApConfig.apProgMgr.GetResString(102), "", "")
        ' IIf evaluates both branches; an empty lookup falls back to the caption, so the topic
        ' becomes "Select HMS Element".
        m_helpTopic = IIf((m_helpTopic = ""), m_caption, m_helpTopic)

    End Sub

#End Region

End Class

''' <summary>
''' The Shared field gives one form reference per process, visible to every command. The getter
''' returns it by assigning to the property name, which is VB's implicit return value.
''' </summary>
Public Class HMSNewProjectForms

    Private Shared m_Form As frmStartNewProject
    Public Shared Property newProjectForm() As frmStartNewProject
        Get
            newProjectForm = m_Form
        End Get
        Set(ByVal value As frmStartNewProject)
            m_Form = value
        End Set
    End Property

End Class

''' <summary>
''' Same holder pattern: the setter only stores the reference and neither creates nor closes a form,
''' so callers own the form's lifetime.
''' </summary>
Public Class HMSProjectPointsForms

    Private Shared m_Form As frmProjectPoints
    Public Shared Property projectPointsForm() As frmProjectPoints
        Get
            projectPointsForm = m_Form
        End Get
        Set(ByVal value As frmProjectPoints)
            m_Form = value
        End Set
    End Property

End Class

''' <summary>
''' Assigning a new threshold form replaces the reference, and the previous form is simply no longer
''' reachable through this class.
''' </summary>
Public Class HMSThresholdForms

    Private Shared m_Form As frmStreamThreshold
    Public Shared Property ThresholdForm() As frmStreamThreshold
        Get
            ThresholdForm = m_Form
        End Get
        Set(ByVal value As frmStreamThreshold)
            m_Form = value
        End Set
    End Property

End Class

Public Class HMSUnitSelectionForms

    Private Shared m_Form As frmHMSUnitSelection
    Public Shared Property UnitSelectionForm() As frmHMSUnitSelection
        Get
            UnitSelectionForm = m_Form
        End Get
        Set(ByVal value As frmHMSUnitSelection)
            m_Form = value
        End Set
    End Property

End Class

''' <summary>
''' Until some code sets MuskingumForm, reading it returns Nothing, so callers must check for that
''' or assign the form first.
''' </summary>
Public Class HMSMuskingumForms

    Private Shared m_Form As frmMuskingumParam
    Public Shared Property MuskingumForm() As frmMuskingumParam
        Get
            MuskingumForm = m_Form
        End Get
        Set(ByVal value As frmMuskingumParam)
            m_Form = value
        End Set
    End Property

End Class

Public Class HMSDisplayBoardForms

    Private Shared m_Form As frmDisplayBoard
    Public Shared Property DisplayBoardForm() As frmDisplayBoard
        Get
            DisplayBoardForm = m_Form
        End Get
        Set(ByVal value As frmDisplayBoard)
            m_Form = value
        End Set
    End Property

End Class

''' <summary>
''' Holds the centroid-method form the same way; nothing here checks whether the stored form is
''' still open.
''' </summary>
Public Class HMSCentroidMethodForms

    Private Shared m_Form As frmCentroidMethod
    Public Shared Property CentroidMethodForm() As frmCentroidMethod
        Get
            CentroidMethodForm = m_Form
        End Get
        Set(ByVal value As frmCentroidMethod)
            m_Form = value
        End Set
    End Property

End Class

Public Class HMSModClarkMethodForms

    Private Shared m_Form As frmModClarkMethod
    Public Shared Property ModClarkMethodForm() As frmModClarkMethod
        Get
            ModClarkMethodForm = m_Form
        End Get
        Set(ByVal value As frmModClarkMethod)
            m_Form = value
        End Set
    End Property

End Class

Public Class HMSSelectHMSProcessForms

    Private Shared m_Form As SelectHMSProcess
    Public Shared Property SelectHMSProcessForm() As SelectHMSProcess
        Get
            SelectHMSProcessForm = m_Form
        End Get
        Set(ByVal value As SelectHMSProcess)
            m_Form = value
        End Set
    End Property

End Class

''' <summary>
''' hmsSelectProjectForm follows the same get and set pattern; the parameter's capitalised name has
''' no effect.
''' </summary>
Public Class HMSSelectProjectForms
    Private Shared m_Form As frmSelectProject
    Public Shared Property hmsSelectProjectForm() As frmSelectProject
        Get
            hmsSelectProjectForm = m_Form
        End Get
        Set(ByVal Value As frmSelectProject)
            m_Form = Value
        End Set
    End Property
End Class

Public Class HMSGageSelectionForms

    Private Shared m_Form As frmGageSelection
    Public Shared Property GageSelectionForm() As frmGageSelection
        Get
            GageSelectionForm = m_Form
        End Get
        Set(ByVal value As frmGageSelection)
            m_Form = value
        End Set
    End Property

End Class

Public Class HMSParamsVectorForms

    Private Shared m_Form As frmSubbasinParamsFromVector
    Public Shared Property ParamsVectorForm() As frmSubbasinParamsFromVector
        Get
            ParamsVectorForm = m_Form
        End Get
        Set(ByVal value As frmSubbasinParamsFromVector)
            m_Form = value
        End Set
    End Property

End Class

''' <summary>
''' The property name TerrainMethodForm differs from the class and form names, but it stores the
''' single frmTerrainPreProSelection reference.
''' </summary>
Public Class HMSTerrainPreproSelectionForms

    Private Shared m_Form As frmTerrainPreProSelection
    Public Shared Property TerrainMethodForm() As frmTerrainPreProSelection
        Get
            TerrainMethodForm = m_Form
        End Get
        Set(ByVal value As frmTerrainPreProSelection)
            m_Form = value
        End Set
    End Property

End Class

Public Class HMSParamSelectionForms

    Private Shared m_Form As frmSelectLookupParam
    Public Shared Property SelectLookupForm() As frmSelectLookupParam
        Get
            SelectLookupForm = m_Form
        End Get
        Set(ByVal value As frmSelectLookupParam)
            m_Form = value
        End Set
    End Property

End Class

''' <summary>
''' FeaturesSelection holds the frmFeaturesToRaster instance; the property's name does not follow
''' the form's name.
''' </summary>
Public Class HMSFeaturesToRasterForms

    Private Shared m_Form As frmFeaturesToRaster
    Public Shared Property FeaturesSelection() As frmFeaturesToRaster
        Get
            FeaturesSelection = m_Form
        End Get
        Set(ByVal value As frmFeaturesToRaster)
            m_Form = value
        End Set
    End Property

End Class

Public Class HMSMetFileSelectionForms

    Private Shared m_Form As frmMetFileSelection
    Public Shared Property MetFilePathForm() As frmMetFileSelection
        Get
            MetFilePathForm = m_Form
        End Get
        Set(ByVal value As frmMetFileSelection)
            m_Form = value
        End Set
    End Property

End Class

Public Class HMSASCIIToDSSForms

    Private Shared m_Form As frmAsciiToDSSForm
    Public Shared Property AsciiToDSSForm() As frmAsciiToDSSForm
        Get
            AsciiToDSSForm = m_Form
        End Get
        Set(ByVal value As frmAsciiToDSSForm)
            m_Form = value
        End Set
    End Property

End Class

''' <summary>
''' CreateHMSProject holds the frmCreateHMSProject form, so every command that reads it sees the
''' same instance.
''' </summary>
Public Class HMSCreateHMSProjectForms

    Private Shared m_Form As frmCreateHMSProject
    Public Shared Property CreateHMSProject() As frmCreateHMSProject
        Get
            CreateHMSProject = m_Form
        End Get
        Set(ByVal value As frmCreateHMSProject)
            m_Form = value
        End Set
    End Property

End Class

Public Class HMSSelectDirectoryForms

    Private Shared m_Form As frmSelectDirectory
    Public Shared Property SelectDirectoryForm() As frmSelectDirectory
        Get
            SelectDirectoryForm = m_Form
        End Get
        Set(ByVal value As frmSelectDirectory)
            m_Form = value
        End Set
    End Property

End Class

''' <summary>
''' The last holder, SelectFileLocation, stores a frmSelectFileLocation reference and behaves like
''' the others: shared, settable and Nothing until assigned.
''' </summary>
Public Class HMSSelectFileForms

    Private Shared m_Form As frmSelectFileLocation
    Public Shared Property SelectFileLocation() As frmSelectFileLocation
        Get
            SelectFileLocation = m_Form
        End Get
        Set(ByVal value As frmSelectFileLocation)
            m_Form = value
        End Set
    End Property

End Class
