' Builds geoprocessing tool parameters (IGPParameterEdit3), either from configured ApLayer entries
' or from plain doubles, longs, booleans, strings, folders, files, fields, linear units and string
' lists. Each builder creates a new GPParameterClass and fills in its name, display name, data
' type, direction and parameter type, then attaches a default value and, where one is supplied, a
' domain. Most builders catch any exception and return Nothing, so callers must check the result
' before adding it to a tool's parameter list. The layer-based overloads pass data type, value and
' domain to helper methods of the class. The shared properties expose the host application, one
' lazily created geoprocessor and flags that hold for the whole process.
Imports System.Windows.Forms
Imports Microsoft.VisualBasic
Imports Microsoft.Win32
Imports System

Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.ADF.Local

Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.DataSourcesRaster

Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApUniqueIDMgr


Partial Public Class ApConfigGP
    Inherits ApConfig

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Backing field for IsArcMap. The getter rewrites it on every read, so it never keeps a value
    ''' longer than one read.
    ''' </summary>
    Private Shared bIsArcMap As Boolean = False
    Private Shared bNewlyCreatedApFramework As Boolean = False
    Public Shared Property NewlyCreatedApFramework() As Boolean
        Get
            Return bNewlyCreatedApFramework
        End Get
        Set(ByVal value As Boolean)
            bNewlyCreatedApFramework = value
        End Set
    End Property

    Public Shared Property AHConfigNodeName() As String
        Get
            Return m_ahConfigName
        End Get
        Set(ByVal value As String)
            m_ahConfigName = value
        End Set
    End Property

    Private Shared m_gpUtilities As IGPUtilities2 = New GPUtilitiesClass()

    ''' <summary>
    ''' The getter works the answer out again from GetApp on each read, so a value written through
    ''' the setter lasts only until the next read replaces it.
    ''' </summary>
    Public Shared Property IsArcMap() As Boolean
        Get
            ' TypeOf ... Is returns False when GetApp is Nothing, so a missing application reads
            ' as not ArcMap rather than raising an error.
            If TypeOf GetApp Is IMxApplication Then
                bIsArcMap = True
            Else
                bIsArcMap = False
            End If
            Return bIsArcMap
        End Get
        Set(ByVal Value As Boolean)
            bIsArcMap = Value
        End Set
    End Property

    Public Shared ReadOnly Property GetApp() As IApplication
        Get
            ' On first access the work object's program manager is filled from ApProgMgrInMap, so
            ' later calls reuse that same manager and return its pApp.
            If ApConfigWork.apProgMgr Is Nothing Then
                ApConfigWork.apProgMgr = ApProgMgrInMap
            End If
            Return ApConfigWork.apProgMgr.pApp
        End Get
    End Property

    Public Shared ReadOnly Property GeoProcessor() As IGeoProcessor
        Get
            ' Created on first request and kept in a shared field, so every caller in the process
            ' gets the same geoprocessor instance.
            If m_geoProcessor Is Nothing Then
                m_geoProcessor = New GeoProcessorClass
            End If

            Return m_geoProcessor
        End Get
    End Property

    ''' <summary>
    ''' Builds a layer parameter without a target location, using the two-argument
    ''' GPValueFromApLayer, and always sets value and domain. A Nothing apLayer fails on
    ''' apLayer.Desc, and the Catch turns that into a Nothing result rather than a placeholder
    ''' parameter.
    ''' </summary>
    Public Shared Function GetGPParameterFromApLayer(ByVal apLayer As ApLayer, ByVal paramName As String, ByVal direction As ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection, ByVal paramType As ESRI.ArcGIS.Geoprocessing.esriGPParameterType) As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit3

        Dim lGpParameter As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit3
        Try
            lGpParameter = New ESRI.ArcGIS.Geoprocessing.GPParameterClass
            Dim strParamDisplayName As String
            ' Any direction other than Input is labelled Output. For example, Desc "Roads" with an
            ' output direction gives the display name "Output Roads".
            If direction = esriGPParameterDirection.esriGPParameterDirectionInput Then
                strParamDisplayName = "Input " + apLayer.Desc
            Else
                strParamDisplayName = "Output " + apLayer.Desc
            End If
            lGpParameter.Name = paramName
            lGpParameter.DisplayName = strParamDisplayName
            lGpParameter.DataType = GetGPDataTypeFromApLayer(apLayer)
            lGpParameter.Value = GPValueFromApLayer(apLayer, direction)
            lGpParameter.Direction = direction
            lGpParameter.ParameterType = paramType
            lGpParameter.Domain = GPDomainFromApLayer(apLayer)
            Return lGpParameter
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Works out the direction from the layer's ForInput flag and forwards to the full overload
    ''' with iInitTool left at 0. If apLayer is Nothing, reading ForInput throws before forwarding,
    ''' so this path returns Nothing instead of the "cannot be found" string parameter.
    ''' </summary>
    Public Shared Function GetGPParameterFromApLayer(ByVal targetLocation As String, ByVal apLayer As ApLayer, ByVal paramName As String, ByVal paramType As ESRI.ArcGIS.Geoprocessing.esriGPParameterType) As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit3
        Dim lGpParameter As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit3
        Dim direction As ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection
        Try
            ' IIf evaluates both branches and returns Object, so the result has to be cast back to
            ' the direction enum.
            direction = CType(IIf(apLayer.ForInput, esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterDirection.esriGPParameterDirectionOutput), esriGPParameterDirection)

            lGpParameter = GetGPParameterFromApLayer(targetLocation, apLayer, paramName, direction, paramType)
            Return lGpParameter
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' With iInitTool 0, the parameter is built in full with value and domain. With any other
    ''' value, only its shape is set (name, display name, data type, direction, parameter type) and
    ''' no value or domain. In both modes, a Nothing apLayer returns a string parameter with an
    ''' empty value whose display text says the configuration for paramName cannot be found, so the
    ''' tool shows the problem instead of failing.
    ''' </summary>
    Public Shared Function GetGPParameterFromApLayer(ByVal targetLocation As String, ByVal apLayer As ApLayer, ByVal paramName As String, ByVal direction As ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection, ByVal paramType As ESRI.ArcGIS.Geoprocessing.esriGPParameterType, _
                Optional ByVal iInitTool As Integer = 0) As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit3
        Try
            Dim strParamDisplayName As String
            Dim lGpParameter As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit3
            lGpParameter = New ESRI.ArcGIS.Geoprocessing.GPParameterClass
            If iInitTool = 0 Then
                If apLayer Is Nothing Then
                    lGpParameter = GetGPParameterString("", paramName, "Configuration for " & paramName & " cannot be found in the configuration.", direction, paramType)
                    Return lGpParameter
                Else
                    If direction = esriGPParameterDirection.esriGPParameterDirectionInput Then
                        strParamDisplayName = "Input " + apLayer.Desc
                    Else
                        strParamDisplayName = "Output " + apLayer.Desc
                    End If
                    lGpParameter.Name = paramName
                    lGpParameter.DisplayName = strParamDisplayName
                    lGpParameter.DataType = GetGPDataTypeFromApLayer(apLayer)

                    ' Unlike the first overload, the target location is passed on so the default
                    ' value can be built for that location.
                    lGpParameter.Value = GPValueFromApLayer(targetLocation, apLayer, direction)
                    lGpParameter.Direction = direction
                    lGpParameter.ParameterType = paramType
                    lGpParameter.Domain = GPDomainFromApLayer(apLayer)
                End If
            Else
                If apLayer Is Nothing Then
                    lGpParameter = GetGPParameterString("", paramName, "Configuration for " & paramName & " cannot be found in the configuration.", direction, paramType)
                    Return lGpParameter
                Else
                    If direction = esriGPParameterDirection.esriGPParameterDirectionInput Then
                        strParamDisplayName = "Input " + apLayer.Desc
                    Else
                        strParamDisplayName = "Output " + apLayer.Desc
                    End If
                    lGpParameter.Name = paramName
                    lGpParameter.DisplayName = strParamDisplayName
                    lGpParameter.DataType = GetGPDataTypeFromApLayer(apLayer)
                    lGpParameter.Direction = direction
                    lGpParameter.ParameterType = paramType
                End If
            End If
            Return lGpParameter
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds a double parameter with a numeric domain. The low limit is always applied and its
    ''' inclusiveness follows lowlimitinclusive. The high limit, when present, is always inclusive.
    ''' Example: lowlimit 0, highlimit 100, lowlimitinclusive False accepts values above 0 up to and
    ''' including 100.
    ''' </summary>
    Public Shared Function GetGPParameterDouble(ByVal defaultValue As Double, ByVal lowlimit As Double, ByVal paramName As String, ByVal displayName As String, ByVal direction As ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection, ByVal paramType As ESRI.ArcGIS.Geoprocessing.esriGPParameterType, _
    Optional ByVal highlimit As Double = -999, Optional ByVal lowlimitinclusive As Boolean = True, _
    Optional ByVal iInitTool As Integer = 0) As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit3
        Try
            Dim lGpParameter As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit3
            lGpParameter = New ESRI.ArcGIS.Geoprocessing.GPParameterClass

            Dim DoubleValue As ESRI.ArcGIS.Geodatabase.IGPDouble = New GPDouble
            DoubleValue.Value = defaultValue
            'Set the Dobule domain with the lower and upper limits (ranges)
            Dim lShiftDistDomain As ESRI.ArcGIS.Geodatabase.IGPNumericDomain = New GPNumericDomain
            lShiftDistDomain.LowLimit = lowlimit
            ' -999 is the "no upper bound" marker. When highlimit is left at -999 the domain stays
            ' open upward, which also means an upper limit of exactly -999 cannot be set.
            If highlimit <> -999 Then
                lShiftDistDomain.SetHighLimit(True, highlimit)
            End If
            lShiftDistDomain.LowLimitInclusive = lowlimitinclusive

            lGpParameter = New ESRI.ArcGIS.Geoprocessing.GPParameterClass()
            lGpParameter.Name = paramName
            lGpParameter.DisplayName = displayName
            lGpParameter.DataType = New GPDoubleType
            lGpParameter.Direction = direction
            lGpParameter.ParameterType = paramType
            lGpParameter.Domain = lShiftDistDomain
            ' A nonzero iInitTool leaves the value empty while the data type and domain still
            ' apply, so the parameter has its constraints but no default.
            If iInitTool = 0 Then
                lGpParameter.Value = DoubleValue
            End If
            Return lGpParameter
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds a long parameter whose domain has only a lower limit. The limit is taken as a Double
    ''' even though values are whole numbers.
    ''' </summary>
    Public Shared Function GetGPParameterLong(ByVal defaultValue As Long, ByVal lowlimit As Double, ByVal paramName As String, ByVal displayName As String, ByVal direction As ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection, ByVal paramType As ESRI.ArcGIS.Geoprocessing.esriGPParameterType, Optional ByVal lowlimitinclusive As Boolean = True, _
                Optional ByVal iInitTool As Integer = 0) As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit3
        Try
            Dim lGpParameter As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit3
            lGpParameter = New ESRI.ArcGIS.Geoprocessing.GPParameterClass

            Dim LongValue As ESRI.ArcGIS.Geodatabase.IGPLong = New GPLong
            ' The Long default is narrowed to Int32. For example, 3,000,000,000 exceeds
            ' 2,147,483,647, raises an overflow exception, and the Catch makes the method return
            ' Nothing.
            LongValue.Value = CType(defaultValue, Int32)
            Dim lLongDomain As ESRI.ArcGIS.Geodatabase.IGPNumericDomain = New GPNumericDomain
            lLongDomain.LowLimit = lowlimit
            lLongDomain.LowLimitInclusive = lowlimitinclusive

            lGpParameter = New ESRI.ArcGIS.Geoprocessing.GPParameterClass()
            lGpParameter.Name = paramName
            lGpParameter.DisplayName = displayName
            lGpParameter.DataType = New GPLongType
            lGpParameter.Direction = direction
            lGpParameter.ParameterType = paramType
            lGpParameter.Domain = lLongDomain
            If iInitTool = 0 Then
                lGpParameter.Value = LongValue
            End If
            Return lGpParameter
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds a boolean parameter with the caller's domain attached as given. If anything throws,
    ''' the empty Catch falls through to the end of the function, which returns Nothing by default.
    ''' </summary>
    Public Shared Function GetGPParameterBoolean(ByVal gpDomain As ESRI.ArcGIS.Geodatabase.IGPDomain, ByVal defaultValue As Boolean, ByVal paramName As String, ByVal displayName As String, ByVal direction As ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection, ByVal paramType As ESRI.ArcGIS.Geoprocessing.esriGPParameterType) As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit3
        Try
            Dim lGpParameter As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit3
            lGpParameter = New ESRI.ArcGIS.Geoprocessing.GPParameterClass

            Dim gpBoolean As ESRI.ArcGIS.Geodatabase.IGPBoolean
            gpBoolean = New ESRI.ArcGIS.Geodatabase.GPBoolean
            gpBoolean.Value = defaultValue

            Dim outParam As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit3 = New GPParameterClass
            outParam.Name = paramName
            outParam.DisplayName = displayName
            outParam.DataType = New GPBooleanType
            outParam.Direction = direction
            outParam.Value = gpBoolean
            outParam.ParameterType = paramType
            outParam.Domain = gpDomain

            outParam.DataType = New GPBooleanType
            outParam.Direction = direction
            outParam.ParameterType = paramType
            outParam.Domain = gpDomain
            Return outParam

        Catch ex As Exception

        End Try

    End Function

    ''' <summary>
    ''' Builds a folder parameter with no domain. The default path text is turned into a typed value
    ''' by GPUtilities. On error the empty Catch falls through and the function returns Nothing.
    ''' </summary>
    Public Shared Function GetGPParameterFolder(ByVal defaultValue As String, ByVal paramName As String, ByVal displayName As String, ByVal direction As esriGPParameterDirection, ByVal paramType As esriGPParameterType) As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit3

        Try
            Dim outParam As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit3 = New GPParameterClass
            Dim gpU As ESRI.ArcGIS.Geoprocessing.GPUtilities
            gpU = New ESRI.ArcGIS.Geoprocessing.GPUtilities
            outParam = New GPParameterClass
            outParam.Name = paramName
            outParam.DisplayName = displayName
            outParam.DataType = New DEFolderType
            outParam.Direction = direction
            ' CreateParameterValue turns the plain path string into a value matching DEFolderType
            ' and the direction, so the value agrees with the declared data type.
            outParam.Value = gpU.CreateParameterValue(defaultValue, New DEFolderType, direction)
            outParam.ParameterType = paramType

            outParam.Direction = direction
            outParam.ParameterType = paramType
            Return outParam
        Catch ex As Exception

        End Try


    End Function

    ''' <summary>
    ''' Same pattern as the folder builder but with DEFileType, and it also attaches the caller's
    ''' domain, for example to limit which files can be chosen.
    ''' </summary>
    Public Shared Function GetGPParameterFile(ByVal gpDomain As ESRI.ArcGIS.Geodatabase.IGPDomain, ByVal defaultValue As String, ByVal paramName As String, ByVal displayName As String, ByVal direction As esriGPParameterDirection, ByVal paramType As esriGPParameterType) As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit3

        Try
            Dim outParam As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit3 = New GPParameterClass
            Dim gpU As ESRI.ArcGIS.Geoprocessing.GPUtilities
            gpU = New ESRI.ArcGIS.Geoprocessing.GPUtilities
            outParam = New GPParameterClass
            outParam.Name = paramName
            outParam.DisplayName = displayName
            outParam.DataType = New DEFileType
            outParam.Direction = direction
            outParam.Value = gpU.CreateParameterValue(defaultValue, New DEFileType, direction)
            outParam.ParameterType = paramType

            outParam.Direction = direction
            outParam.ParameterType = paramType
            outParam.Domain = gpDomain
            Return outParam
        Catch ex As Exception

        End Try


    End Function

    ''' <summary>
    ''' Builds a string parameter that carries a domain, so the tool can limit or check the text
    ''' against whatever IGPDomain the caller passes.
    ''' </summary>
    Public Shared Function GetGPParameterStringDomain(ByVal gpDomain As ESRI.ArcGIS.Geodatabase.IGPDomain, ByVal defaultValue As String, ByVal paramName As String, ByVal displayName As String, ByVal direction As esriGPParameterDirection, ByVal paramType As esriGPParameterType) As IGPParameterEdit3
        Try
            Dim gpString As IGPString = New GPString
            gpString.Value = defaultValue

            Dim strLayerParam As IGPParameterEdit3 = New GPParameterClass
            strLayerParam.Name = paramName
            strLayerParam.DisplayName = displayName
            strLayerParam.DataType = New GPStringType
            strLayerParam.Value = gpString
            strLayerParam.Direction = direction
            strLayerParam.ParameterType = paramType
            strLayerParam.Domain = gpDomain
            Return strLayerParam
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The default pairs a number with a unit in one GPLinearUnit value. No domain is set, so any
    ''' positive, zero or negative distance is accepted at this level.
    ''' </summary>
    Public Shared Function GetGPParameterLinearUnit(ByVal defaultUnit As esriUnits, ByVal defaultValue As Double, ByVal paramName As String, ByVal displayName As String, ByVal direction As esriGPParameterDirection, ByVal paramType As esriGPParameterType) As IGPParameterEdit3
        Try
            Dim lLinearUnit As IGPLinearUnit = New GPLinearUnit
            lLinearUnit.Units = defaultUnit
            lLinearUnit.Value = defaultValue

            Dim lLinearParam As IGPParameterEdit3 = New GPParameterClass
            lLinearParam.Name = paramName
            lLinearParam.DisplayName = displayName
            lLinearParam.DataType = New GPLinearUnitType
            lLinearParam.Value = lLinearUnit
            lLinearParam.Direction = direction
            lLinearParam.ParameterType = paramType
            Return lLinearParam
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds a multivalue string parameter: each entry in valueChecked becomes one member of the
    ''' default value, and the coded value domain supplies the allowed choices.
    ''' </summary>
    Public Shared Function GetGPParameterMultivalueString(ByVal gpcodeValueDomain As ESRI.ArcGIS.Geodatabase.IGPCodedValueDomain, ByVal valueChecked As String(), ByVal paramName As String, ByVal displayName As String, ByVal direction As esriGPParameterDirection, ByVal paramType As esriGPParameterType) As IGPParameterEdit3
        Try
            Dim lStringType As IGPDataType = New GPStringType
            Dim lStringValue As IGPString

            Dim lMultiValue As IGPMultiValue = New GPMultiValueClass()
            ' The member data type is set on both the value and the data type so the two describe
            ' the same string members.
            lMultiValue.MemberDataType = lStringType

            Dim lMultiValueType As IGPMultiValueType = New GPMultiValueType
            lMultiValueType.MemberDataType = lStringType

            ' An empty array has upper bound -1, so the loop runs zero times and the parameter
            ' starts with no members. A Nothing array throws here and the method returns Nothing.
            For i As Integer = 0 To valueChecked.GetUpperBound(0)
                Dim strCtrVal As String = valueChecked(i)
                lStringValue = New GPString
                lStringValue.Value = strCtrVal
                lMultiValue.AddValue(lStringValue)
            Next

            Dim lMultiValueControl As UID
            lMultiValueControl = New esriSystem.UIDClass()
            ' A fixed class ID is assigned to ControlCLSID further down, so the tool dialog uses
            ' that control for this parameter instead of its default one.
            lMultiValueControl.Value = "{38C34610-C7F7-11D5-A693-0008C711C8C1}"

            Dim lMultiValueParam As IGPParameterEdit3 = New GPParameterClass
            lMultiValueParam.Name = paramName
            lMultiValueParam.DisplayName = displayName
            lMultiValueParam.DataType = lMultiValueType
            lMultiValueParam.Value = lMultiValue
            lMultiValueParam.Direction = direction
            lMultiValueParam.ParameterType = paramType
            lMultiValueParam.Domain = gpcodeValueDomain
            lMultiValueParam.ControlCLSID = lMultiValueControl

            Return lMultiValueParam
        Catch ex As Exception
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Builds a plain string parameter with no domain. The layer overloads also use it for their
    ''' "configuration cannot be found" placeholder, passing an empty default.
    ''' </summary>
    Public Shared Function GetGPParameterString(ByVal defaultValue As String, ByVal paramName As String, ByVal displayName As String, ByVal direction As esriGPParameterDirection, ByVal paramType As esriGPParameterType) As IGPParameterEdit3
        Try
            Dim lStringValue As IGPString = New GPString
            lStringValue.Value = defaultValue

            Dim lStringParam As IGPParameterEdit3 = New GPParameterClass
            lStringParam.Name = paramName
            lStringParam.DisplayName = displayName
            lStringParam.DataType = New GPStringType
            lStringParam.Value = lStringValue
            lStringParam.Direction = direction
            lStringParam.ParameterType = paramType
            Return lStringParam
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The data type is FieldType while the default value is stored as a plain GPString holding the
    ''' field name. The caller's domain decides which fields are allowed.
    ''' </summary>
    Public Shared Function GetGPParameterField(ByVal gpDomain As ESRI.ArcGIS.Geodatabase.IGPDomain, ByVal defaultValue As String, ByVal paramName As String, ByVal displayName As String, ByVal direction As esriGPParameterDirection, ByVal paramType As esriGPParameterType) As IGPParameterEdit3
        Try
            Dim gpString As IGPString = New GPString
            gpString.Value = defaultValue

            Dim strLayerParam As IGPParameterEdit3 = New GPParameterClass
            strLayerParam.Name = paramName
            strLayerParam.DisplayName = displayName
            strLayerParam.DataType = New FieldType
            strLayerParam.Value = gpString
            strLayerParam.Direction = direction
            strLayerParam.ParameterType = paramType
            strLayerParam.Domain = gpDomain
            Return strLayerParam
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
End Class
