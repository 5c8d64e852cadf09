' Declares a COM-visible geoprocessing function class that implements every IGPFunction member
' with an empty body. Each property and function therefore returns its type's default: Nothing for
' objects, arrays and strings, 0 for HelpContext, and False for IsLicensed. Execute does nothing
' and posts no messages. The class keeps no state and makes no calls, so its members can be
' invoked in any order.
#Region "Option Statements"
Option Strict On
Option Explicit On
#End Region

#Region "Imports"
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
#End Region

#Region "PlaceHolder for GOTOOLs"
''' <summary>
''' The three GUIDs are the class, interface and event identifiers used for COM registration, and
''' changing any of them changes the identity under which the class is registered.
''' </summary>
<ComClass("1c23333f-8413-4ecf-8a82-60ae9ac454bd", 
          "d7eaaa80-64b4-405c-ac7c-e12b935c896a", 
          "211288e6-c8b9-46d1-b4f3-2610fd03de3a")>
Public Class GPProcTool
Implements IGPFunction

#Region "Public Sub New"
    ''' <summary>
    ''' COM creation requires a public constructor with no parameters, so this one must remain even
    ''' though it is empty.
    ''' </summary>
    Public Sub New()
    End Sub
#End Region

#Region "Properties"
    '***********************************************************
    '*** .NET patch to ensure correct registration of GOTOOLs
    '*   Includes full method recreation from IGPFunction as regular methods
    '*   for GOTOOLs
    '
    ' Property DialogCLSID as UID
    '***********************************************************
    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get

        End Get
    End Property


    '***********************************************************
    ' Property DisplayName
    '***********************************************************
    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get

        End Get
    End Property


    '***********************************************************
    ' Property FullName
    '***********************************************************
    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get

        End Get
    End Property

    '***********************************************************
    ' Property HelpContext
    '***********************************************************
    Public ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get

        End Get
    End Property

    '***********************************************************
    ' Property HelpFile
    '***********************************************************
    Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get

        End Get
    End Property

    '***********************************************************
    ' Property MetadataFile
    '***********************************************************
    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get

        End Get
    End Property

    '***********************************************************
    ' Property Name
    '***********************************************************
    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get

        End Get
    End Property

    '***********************************************************
    ' Property ParameterInfo
    '***********************************************************
#End Region

#Region "Methods"

    ''' <summary>
    ''' Returns Nothing, so the tool exposes no parameter definitions, and a Validate built on them
    ''' would have nothing to check against.
    ''' </summary>
    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get

        End Get
    End Property

    ''' <summary>
    ''' Leaves the message collection untouched, so a run ends without reporting output, warnings or
    ''' errors.
    ''' </summary>
    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute

    End Sub

    ''' <summary>
    ''' Returns False, the Boolean default, because no value is assigned.
    ''' </summary>
    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed

    End Function

    '***********************************************************
    ' Function Validate
    '***********************************************************
    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate

    End Function

#End Region


#Region "IGPFunction Implementation Placeholder"
    ''' <summary>
    ''' Returns Nothing for every parameter, so no renderer is supplied for any output.
    ''' </summary>
    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer

    End Function

#End Region

End Class
#End Region
