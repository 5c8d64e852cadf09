' GPProcTool declares the full IGPFunction member set and is exposed to COM through its ComClass
' attribute. No member assigns a result, so each one returns its type's default value: Nothing for
' object and string members, 0 for HelpContext and False for IsLicensed.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing

''' <summary>
''' The attribute reads the identifier constants from inside the class, so it can use them even
''' though they are Private.
''' </summary>
<ComClass(GPProcTool.ClassId, GPProcTool.InterfaceId, GPProcTool.EventsId)> _
Public Class GPProcTool
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction

#Region "GP Function"
    ''' <summary>
    ''' Being Private, these identifiers cannot be read from outside the class, unlike the public
    ''' constants on ApUniqueIDWork.
    ''' </summary>
    Private Const ClassId As String = "1c23333f-8413-4ecf-8a82-60ae9ac454bd"
    Private Const InterfaceId As String = "d7eaaa80-64b4-405c-ac7c-e12b935c896a"
    Private Const EventsId As String = "211288e6-c8b9-46d1-b4f3-2610fd03de3a"
#End Region

    Public Sub New()
    End Sub

    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get

        End Get
    End Property

    Public ReadOnly Property FullName() As IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get

        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get

        End Get
    End Property

    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute

    End Sub

    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer

    End Function

    Public ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get

        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get

        End Get
    End Property

    ''' <summary>
    ''' With no Return statement this gives False, the Boolean default.
    ''' </summary>
    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed

    End Function

    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get

        End Get
    End Property

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get

        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing, so no parameter definitions are supplied.
    ''' </summary>
    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get

        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing in place of a message set.
    ''' </summary>
    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate

    End Function

End Class
