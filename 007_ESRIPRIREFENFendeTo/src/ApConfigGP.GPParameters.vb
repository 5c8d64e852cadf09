' Builds ArcGIS geoprocessing tool parameters (IGPParameterEdit3) either from a configured ApLayer
' or from plain default values such as numbers, booleans, paths, strings, fields, dates, extents,
' linear units and string lists. The layer-based builders combine GetGPDataTypeFromApLayer,
' GPValueFromApLayer and GPDomainFromApLayer, so the layer's type decides the parameter's data
' type, value and geometry filter. Every builder fills a fresh GPParameterClass inside a Try block
' and returns Nothing on any exception, so callers must check the result before adding it to a
' tool's parameter array. Shared properties lazily supply the host application and one reused
' geoprocessor.
Option Strict Off
Option Explicit On

Imports ESRI.ArcGIS
Imports Microsoft.VisualBasic
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports System.Math
Imports Microsoft.VisualBasic.ControlChars
Imports System.Runtime.InteropServices.Marshal
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.PRIREFEN.ApHydro


Partial Public Class ApConfigGP
    Inherits ApConfig

    ''' <summary>
    ''' One GP utilities instance, created when the class is first used and shared by every caller
    ''' of the class.
    ''' </summary>
    Private Shared m_gpUtilities As IGPUtilities2 = New GPUtilitiesClass
    ''' <summary>
    ''' Cache for IsArcMap; the getter overwrites it from the host application's type on every read.
    ''' </summary>
    Private Shared bIsArcMap As Boolean = False


    Public Shared Property AHConfigNodeName() As String
        Get
            AHConfigNodeName = m_ahConfigName
        End Get
        Set(ByVal Value As String)
            m_ahConfigName = Value
        End Set
    End Property

    ''' <summary>
    ''' The getter recomputes the flag from GetApp each time, so a value assigned through the setter
    ''' holds only until the next read; the flag is returned boxed as an Object.
    ''' </summary>
    Public Shared Property IsArcMap() As Object
        Get
            If TypeOf GetApp Is IMxApplication Then
                bIsArcMap = True
            Else
                bIsArcMap = False
            End If
            IsArcMap = bIsArcMap
        End Get
        Set(ByVal Value As Object)
            bIsArcMap = Value
        End Set
    End Property

    ''' <summary>
    ''' On first use, fills the shared apProgMgr from ApProgMgrInMap, then returns its pApp; if both
    ''' are Nothing, the member access throws a NullReferenceException.
    ''' </summary>
    Public Shared ReadOnly Property GetApp() As IApplication
        Get
            If apProgMgr Is Nothing Then
                apProgMgr = ApProgMgrInMap
            End If
            GetApp = apProgMgr.pApp
        End Get
    End Property


    ''' <summary>
    ''' Creates the GeoProcessorClass only on the first call and hands back that same instance
    ''' afterwards, so all callers share one geoprocessor.
    ''' </summary>
    Public Shared ReadOnly Property GeoProcessor() As IGeoProcessor
        Get
            If m_geoProcessor Is Nothing Then
                m_geoProcessor = New GeoProcessorClass
            End If
            GeoProcessor = m_geoProcessor
        End Get
    End Property

    Public Shared Property FN_TYPE() As String
        Get
            FN_TYPE = _FN_TYPE
        End Get
        Set(ByVal Value As String)
            _FN_TYPE = Value
        End Set
    End Property

    ''' <summary>
    ''' Builds a layer parameter whose name, data type, value and domain all come from the ApLayer;
    ''' a Nothing apLayer, or any failure in the helper calls, makes the function return Nothing
    ''' instead of throwing.
    ''' </summary>
    Shared Function GetGPParameterFromApLayer(ByVal apLayer As ApLayer, ByVal paramName As String, _
     ByVal direction As esriGPParameterDirection, ByVal paramType As esriGPParameterType) As IGPParameterEdit3

        Try
            GetGPParameterFromApLayer = New GPParameterClass
            Dim displayName As String
            ' Only the input direction gets the "Input " prefix, and any other direction gets
            ' "Output "; for example, an input layer with Desc "Streams" is shown as "Input
            ' Streams".
            If direction = esriGPParameterDirection.esriGPParameterDirectionInput Then
                displayName = "Input " & apLayer.Desc
            Else
                displayName = "Output " & apLayer.Desc
            End If

            With GetGPParameterFromApLayer
                .Name = paramName
                .DisplayName = displayName
                ' Can be Nothing for layer types that GetGPDataTypeFromApLayer does not map, such
                ' as TIN or folder layers.
                .DataType = GetGPDataTypeFromApLayer(apLayer)
                .Value = GPValueFromApLayer(apLayer, direction)
                .Direction = direction
                .ParameterType = paramType
                .Domain = GPDomainFromApLayer(apLayer)
            End With
        Catch ex As Exception
            GetGPParameterFromApLayer = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Overload that passes targetLocation through to the value builder and defaults to a required
    ''' input parameter when direction and paramType are omitted.
    ''' </summary>
    Shared Function GetGPParameterFromApLayer(ByVal targetLocation As String, ByVal apLayer As ApLayer, _
     ByVal paramName As String, Optional ByVal direction As esriGPParameterDirection = esriGPParameterDirection.esriGPParameterDirectionInput, _
     Optional ByVal paramType As esriGPParameterType = esriGPParameterType.esriGPParameterTypeRequired) As IGPParameterEdit3

        Try
            GetGPParameterFromApLayer = New GPParameterClass
            ' A layer missing from configuration still yields a parameter: a string parameter with
            ' an empty value whose display name carries the error text, e.g. paramName "Basins"
            ' shows "Configuration for Basins cannot be found in the configuration.".
            If apLayer Is Nothing Then
                GetGPParameterFromApLayer = GetGPParameterString("", paramName, "Configuration for " & paramName & " cannot be found in the configuration.", direction, paramType)
                Exit Function
            End If
            Dim displayName As String
            If direction = esriGPParameterDirection.esriGPParameterDirectionInput Then
                displayName = "Input " & apLayer.Desc
            Else
                displayName = "Output " & apLayer.Desc
            End If

            With GetGPParameterFromApLayer
                .Name = paramName
                .DisplayName = displayName
                .DataType = GetGPDataTypeFromApLayer(apLayer)
                ' Unlike the first overload, the value is resolved against targetLocation, so the
                ' same layer can be placed under different workspaces.
                .Value = GPValueFromApLayer(targetLocation, apLayer, direction)
                .Direction = direction
                .ParameterType = paramType
                .Domain = GPDomainFromApLayer(apLayer)

            End With
        Catch ex As Exception
            GetGPParameterFromApLayer = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Double parameter whose numeric domain always has an inclusive lower bound; an upper bound is
    ''' added only when highlimit differs from -999.
    ''' </summary>
    Shared Function GetGPParameterDouble(ByVal defaultValue As Double, ByVal lowlimit As Double, _
     ByVal paramName As String, ByVal displayName As String, ByVal direction As esriGPParameterDirection, _
     ByVal paramType As esriGPParameterType, Optional ByVal highlimit As Double = -999) As IGPParameterEdit3

        Try
            GetGPParameterDouble = New GPParameterClass
            Dim gpValue As IGPDouble = New GPDoubleClass
            gpValue.Value = defaultValue
            Dim gpnumericDomain As IGPNumericDomain = New GPNumericDomainClass
            gpnumericDomain.LowLimit = lowlimit
            ' -999 is the "no upper bound" sentinel, so a genuine upper limit of exactly -999
            ' cannot be set; e.g. default 0.5, low 0 with highlimit omitted allows any value of 0
            ' or more.
            If highlimit <> -999 Then
                gpnumericDomain.SetHighLimit(True, highlimit)
            End If
            gpnumericDomain.LowLimitInclusive = True
            GetGPParameterDouble = New GPParameterClass
            With GetGPParameterDouble
                .Name = paramName
                .DisplayName = displayName
                .DataType = New GPDoubleTypeClass
                .Direction = direction
                .Value = gpValue
                .ParameterType = paramType
                .Domain = gpnumericDomain
            End With
        Catch ex As Exception
            GetGPParameterDouble = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Long parameter with only an inclusive lower bound and no upper bound.
    ''' </summary>
    Shared Function GetGPParameterLong(ByVal defaultValue As Long, ByVal lowlimit As Double, _
   ByVal paramName As String, ByVal displayName As String, ByVal direction As esriGPParameterDirection, _
   ByVal paramType As esriGPParameterType) As IGPParameterEdit3

        Try
            GetGPParameterLong = New GPParameterClass
            Dim gpLong As IGPLong = New GPLongClass
            ' CInt narrows the 64-bit default to Int32, so a default above 2147483647 raises an
            ' OverflowException, which the Catch turns into a Nothing result.
            gpLong.Value = CInt(defaultValue)
            Dim gpnumericDomain As IGPNumericDomain = New GPNumericDomainClass
            gpnumericDomain.LowLimit = lowlimit
            gpnumericDomain.LowLimitInclusive = True
            GetGPParameterLong = New GPParameterClass
            With GetGPParameterLong
                .Name = paramName
                .DisplayName = displayName
                .DataType = New GPLongTypeClass
                .Direction = direction
                .Value = gpLong
                .ParameterType = paramType
                .Domain = gpnumericDomain
            End With
        Catch ex As Exception
            GetGPParameterLong = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Boolean parameter; gpDomain is attached as given and may be Nothing when no domain is
    ''' wanted.
    ''' </summary>
    Shared Function GetGPParameterBoolean(ByVal gpDomain As IGPDomain, ByVal defaultValue As Boolean, ByVal paramName As String, _
       ByVal displayName As String, ByVal direction As esriGPParameterDirection, _
       ByVal paramType As esriGPParameterType) As IGPParameterEdit3
        Try
            GetGPParameterBoolean = New GPParameterClass
            Dim gpBool As IGPBoolean = New GPBooleanClass
            gpBool.Value = defaultValue
            GetGPParameterBoolean = New GPParameterClass
            With GetGPParameterBoolean
                .Name = paramName
                .DisplayName = displayName
                .DataType = New GPBooleanTypeClass
                .Direction = direction
                .Value = gpBool
                .ParameterType = paramType
                .Domain = gpDomain
                .DataType = New GPBooleanTypeClass
                .Direction = direction
                .ParameterType = paramType
                .Domain = gpDomain

            End With
        Catch ex As Exception
            GetGPParameterBoolean = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Folder parameter whose value GPUtilities builds from the path text with the folder data type
    ''' and direction; no domain is attached.
    ''' </summary>
    Shared Function GetGPParameterFolder(ByVal defaultValue As String, ByVal paramName As String, _
      ByVal displayName As String, ByVal direction As esriGPParameterDirection, _
      ByVal paramType As esriGPParameterType) As IGPParameterEdit3
        Try
            GetGPParameterFolder = New GPParameterClass
            Dim gpUtil As GPUtilities = New GPUtilitiesClass
            GetGPParameterFolder = New GPParameterClass
            With GetGPParameterFolder
                .Name = paramName
                .DisplayName = displayName
                .DataType = New DEFolderTypeClass
                .Direction = direction
                ' CreateParameterValue turns the plain path string into a GP value of the folder
                ' type, so the same text could not be assigned to Value directly.
                .Value = gpUtil.CreateParameterValue(defaultValue, New DEFolderTypeClass, direction)
                .ParameterType = paramType
                .Direction = direction
                .ParameterType = paramType
            End With
        Catch ex As Exception
            GetGPParameterFolder = Nothing
        End Try
    End Function

    ''' <summary>
    ''' File parameter built the same way as the folder one but with the file data type, plus a
    ''' caller-supplied domain that can restrict which files are accepted.
    ''' </summary>
    Shared Function GetGPParameterFile(ByVal gpDomain As IGPDomain, ByVal defaultValue As String, ByVal paramName As String, _
       ByVal displayName As String, ByVal direction As esriGPParameterDirection, _
       ByVal paramType As esriGPParameterType) As IGPParameterEdit3
        Try
            GetGPParameterFile = New GPParameterClass
            Dim gpUtil As GPUtilities = New GPUtilitiesClass
            GetGPParameterFile = New GPParameterClass
            With GetGPParameterFile
                .Name = paramName
                .DisplayName = displayName
                .DataType = New DEFileTypeClass
                .Direction = direction
                .Value = gpUtil.CreateParameterValue(defaultValue, New DEFileTypeClass, direction)
                .ParameterType = paramType
                .Direction = direction
                .ParameterType = paramType
                .Domain = gpDomain
            End With
        Catch ex As Exception
            GetGPParameterFile = Nothing
        End Try
    End Function

    ''' <summary>
    ''' String parameter limited by a caller-supplied domain; direction and parameter type default
    ''' to a required input.
    ''' </summary>
    Shared Function GetGPParameterStringDomain(ByVal gpDomain As IGPDomain, ByVal defaultValue As String, ByVal paramName As String, _
      ByVal displayName As String, Optional ByVal direction As esriGPParameterDirection = esriGPParameterDirection.esriGPParameterDirectionInput, _
      Optional ByVal paramType As esriGPParameterType = esriGPParameterType.esriGPParameterTypeRequired) As IGPParameterEdit3
        Try
            Dim gpString As IGPString = New GPStringClass
            gpString.Value = defaultValue
            GetGPParameterStringDomain = New GPParameterClass
            With GetGPParameterStringDomain
                .Name = paramName
                .DisplayName = displayName
                .DataType = New GPStringTypeClass
                .Value = gpString
                .Direction = direction
                .ParameterType = paramType
                .Domain = gpDomain
            End With
        Catch ex As Exception
            GetGPParameterStringDomain = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Linear unit parameter pairing a number with a unit, e.g. defaultValue 30 with esriMeters
    ''' gives a 30-meter distance; no domain is attached.
    ''' </summary>
    Shared Function GetGPParameterLinearUnit(ByVal defaultUnit As esriUnits, ByVal defaultValue As Double, ByVal paramName As String, _
       ByVal displayName As String, ByVal direction As esriGPParameterDirection, _
       ByVal paramType As esriGPParameterType) As IGPParameterEdit3
        Try
            Dim gpLinearUnit As IGPLinearUnit = New GPLinearUnitClass
            gpLinearUnit.Units = defaultUnit
            gpLinearUnit.Value = defaultValue
            GetGPParameterLinearUnit = New GPParameterClass
            With GetGPParameterLinearUnit
                .Name = paramName
                .DisplayName = displayName
                .DataType = New GPLinearUnitTypeClass
                .Value = gpLinearUnit
                .Direction = direction
                .ParameterType = paramType
            End With
        Catch ex As Exception
            GetGPParameterLinearUnit = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Multivalue string parameter whose choices come from the coded value domain, and whose
    ''' checked items are the strings in valueChecked.
    ''' </summary>
    Shared Function GetGPParameterMultivalueString(ByVal gpcodeValueDomain As IGPCodedValueDomain, ByVal valueChecked() As String, ByVal paramName As String, _
        ByVal displayName As String, ByVal direction As esriGPParameterDirection, _
        ByVal paramType As esriGPParameterType) As IGPParameterEdit3
        Try
            Dim gpStringType As IGPDataType = New GPStringTypeClass

            ' The member type is set on both the value and the data type so that the parameter's
            ' value matches its declared multivalue type.
            Dim pMultival As IGPMultiValue = New GPMultiValueClass
            pMultival.MemberDataType = gpStringType

            Dim pmultiValueType As IGPMultiValueType = New GPMultiValueTypeClass
            pmultiValueType.MemberDataType = gpStringType

            Dim m As Integer
            Dim valueCheck As String
            ' An empty array has an upper bound of -1, so the loop is skipped and nothing starts
            ' checked; a Nothing array throws here and the function returns Nothing.
            For m = 0 To valueChecked.GetUpperBound(0)
                valueCheck = valueChecked(m)
                Dim gpvalue As IGPString = New GPStringClass
                gpvalue.Value = valueCheck
                'For multivalues to be displayed in checklist, add values to the input gp value 
                pMultival.AddValue(CType(gpvalue, IGPValue))
            Next

            ' This fixed UID is assigned to ControlCLSID below, which tells the tool dialog which
            ' control to use for editing this parameter.
            Dim uidStringList As UIDClass = New UIDClass
            uidStringList.Value = "{38C34610-C7F7-11D5-A693-0008C711C8C1}"

            GetGPParameterMultivalueString = New GPParameterClass
            With GetGPParameterMultivalueString
                .Name = paramName
                .DisplayName = displayName
                .DataType = pmultiValueType
                .Value = pMultival
                .Direction = direction
                .ParameterType = paramType
                .Domain = gpcodeValueDomain
                .ControlCLSID = uidStringList
            End With
        Catch ex As Exception
            GetGPParameterMultivalueString = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Plain string parameter with no domain; the layer overload uses it to report a missing
    ''' configuration entry.
    ''' </summary>
    Shared Function GetGPParameterString(ByVal defaultValue As String, ByVal paramName As String, _
      ByVal displayName As String, ByVal direction As esriGPParameterDirection, _
      ByVal paramType As esriGPParameterType) As IGPParameterEdit3

        Try
            Dim gpString As IGPString = New GPStringClass
            gpString.Value = defaultValue
            GetGPParameterString = New GPParameterClass
            With GetGPParameterString
                .Name = paramName
                .DisplayName = displayName
                .DataType = New GPStringTypeClass
                .Value = gpString
                .Direction = direction
                .ParameterType = paramType
            End With
        Catch ex As Exception
            GetGPParameterString = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Field parameter: the data type is FieldType, but the default is stored as a GPString holding
    ''' the field name, and the caller's domain is attached unchanged.
    ''' </summary>
    Shared Function GetGPParameterField(ByVal gpDomain As IGPDomain, ByVal defaultValue As String, ByVal paramName As String, _
        ByVal displayName As String, ByVal direction As esriGPParameterDirection, _
        ByVal paramType As esriGPParameterType) As IGPParameterEdit3

        Try
            Dim gpString As IGPString = New GPStringClass
            gpString.Value = defaultValue
            GetGPParameterField = New GPParameterClass

            With GetGPParameterField
                .Name = paramName
                .DisplayName = displayName
                .DataType = New FieldTypeClass
                .Value = gpString
                .Direction = direction
                .ParameterType = paramType
                .Domain = gpDomain
            End With
        Catch ex As Exception
            GetGPParameterField = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Date parameter whose value is a new GPDate with no date assigned, so it starts out empty.
    ''' </summary>
    Shared Function GetGPParameterDate(ByVal paramName As String, _
     ByVal displayName As String, ByVal direction As esriGPParameterDirection, _
     ByVal paramType As esriGPParameterType) As IGPParameterEdit3

        Try
            GetGPParameterDate = New GPParameterClass
            Dim gpDate As IGPDate = New GPDateClass

            GetGPParameterDate = New GPParameterClass
            With GetGPParameterDate
                .Name = paramName
                .DisplayName = displayName
                .DataType = New GPDateTypeClass
                .Direction = direction
                .Value = gpDate
                .ParameterType = paramType
            End With
        Catch ex As Exception
            GetGPParameterDate = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Extent parameter set only from the enum choice; both other SetExtent arguments are Nothing,
    ''' so no explicit envelope or spatial reference is supplied.
    ''' </summary>
    Shared Function GetGPParameterExtent(ByVal defaultValue As esriGPExtentEnum, _
       ByVal paramName As String, _
       ByVal displayName As String, ByVal direction As esriGPParameterDirection, _
       ByVal paramType As esriGPParameterType) As IGPParameterEdit3

        Try
            Dim gpextent As IGPExtent = New GPExtentClass
            gpextent.SetExtent(defaultValue, Nothing, Nothing)

            GetGPParameterExtent = New GPParameterClass
            With GetGPParameterExtent
                .Name = paramName
                .DisplayName = displayName
                .DataType = New GPExtentTypeClass
                .Value = gpextent
                .Direction = direction
                .ParameterType = paramType
            End With
        Catch ex As Exception
            GetGPParameterExtent = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Maps the layer type to a GP data type: raster to raster layer, feature to feature layer,
    ''' tabular dataset to table view, and raster catalog to raster catalog layer. Every other type
    ''' gives Nothing, and an exception such as a Nothing apLayer is swallowed, also leaving
    ''' Nothing.
    ''' </summary>
    Shared Function GetGPDataTypeFromApLayer(ByVal apLayer As ApLayer) As IGPDataType
        Try
            Select Case apLayer.LayerType
                Case ApLayer.ApLayerType.ApRasterLayerType
                    GetGPDataTypeFromApLayer = New GPRasterLayerTypeClass
                Case Apframework.ApLayer.ApLayerType.ApFeatureLayerType
                    GetGPDataTypeFromApLayer = New GPFeatureLayerTypeClass
                Case Apframework.ApLayer.ApLayerType.ApTabularDatasetType
                    GetGPDataTypeFromApLayer = New GPTableViewTypeClass
                Case Apframework.ApLayer.ApLayerType.ApRasterCatalogType
                    GetGPDataTypeFromApLayer = New GPRasterCatalogLayerTypeClass
                ' TIN, folder, network and geometric network types are listed explicitly, but they
                ' end the same way as Case Else, with no GP data type.
                Case Apframework.ApLayer.ApLayerType.ApTINLayerType
                    GetGPDataTypeFromApLayer = Nothing
                Case Apframework.ApLayer.ApLayerType.ApFolderType
                    GetGPDataTypeFromApLayer = Nothing
                Case Apframework.ApLayer.ApLayerType.ApPGNetType
                    GetGPDataTypeFromApLayer = Nothing
                Case Apframework.ApLayer.ApLayerType.ApNetDatasetExtensionType
                    GetGPDataTypeFromApLayer = Nothing
                Case Apframework.ApLayer.ApLayerType.ApGeometricNetworkType
                    GetGPDataTypeFromApLayer = Nothing
                Case Else
                    GetGPDataTypeFromApLayer = Nothing
            End Select

        Catch ex As Exception
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Only feature layers get a domain, a feature class domain that filters by geometry type;
    ''' every other layer type returns Nothing.
    ''' </summary>
    Shared Function GPDomainFromApLayer(ByVal apLayer As ApLayer) As IGPDomain
        Dim gpFCLDomain As IGPFeatureClassDomain = Nothing
        Try
            Dim apType As ApLayer.ApLayerType = apLayer.LayerType
            Select Case apType
                Case ApLayer.ApLayerType.ApFeatureLayerType
                    gpFCLDomain = New GPFeatureClassDomainClass
                    'to avoid only one type to be added to FCLDomain
                    If apLayer.ShapeType = esriGeometryType.esriGeometryAny Then
                        gpFCLDomain.AddType(esriGeometryType.esriGeometryLine)
                        gpFCLDomain.AddType(esriGeometryType.esriGeometryPolygon)
                        gpFCLDomain.AddType(esriGeometryType.esriGeometryPoint)
                        gpFCLDomain.AddType(esriGeometryType.esriGeometryPolyline)
                    Else
                        gpFCLDomain.AddType(apLayer.ShapeType)
                    End If
            End Select
        Catch ex As Exception
        End Try
        ' Assigned after the Try block, so if AddType fails partway, the domain built up to that
        ' point is still returned rather than Nothing.
        GPDomainFromApLayer = gpFCLDomain
    End Function

End Class
