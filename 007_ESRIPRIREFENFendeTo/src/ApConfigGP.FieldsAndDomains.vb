' Helpers for geoprocessing tools and their configuration XML: they edit XML attributes and
' elements, build parameter domains, copy schema and environment settings from input values to
' output values, and add fields or create tables and feature classes. Field and table work runs
' either through geoprocessor tools such as AddField_management and CreateTable_management or
' directly through ArcObjects. Field definitions come from ApLayer and ApField objects, which are
' looked up by tag name. Most methods catch exceptions and report failure through a False or
' Nothing result or a ByRef message string rather than rethrowing.
Imports System.Xml

Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.GeoDatabaseUI
Imports ESRI.ArcGIS.Geoprocessing

Imports ESRI.PRIREFEN.ApFramework

Partial Public Class ApConfigGP
    Inherits ApConfig



#Region "Code For Geoprocessor"

    ''' <summary>
    ''' Insert/Add or Update an attribute from the given XmlNode parameter
    ''' </summary>
    Public Shared Function UpdateAttribute(ByRef xmlNode As Xml.XmlNode, ByVal name As String, ByVal value As String) As Boolean

        ' If the attribute already exists, its value is overwritten in place. Otherwise the node
        ' is treated as an XmlElement and a new attribute is added. For a node with no attribute
        ' collection, such as a text node, Attributes is Nothing, the lookup throws, and the empty
        ' catch lets the function return its default False.
        Try

            If xmlNode Is Nothing Then
                Return False
            End If

            Dim node As Xml.XmlNode = xmlNode.Attributes.GetNamedItem(name)
            If node Is Nothing Then
                Dim xele As Xml.XmlElement = xmlNode
                xele.SetAttribute(name, value)
            Else
                node.Value = value
            End If
            Return True
        Catch ex As Exception
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Makes an output dataset value take its spatial reference and extent from the environment
    ''' settings when these are set, and otherwise from the input dataset. Both GP values must be
    ''' usable as IDEGeoDataset, or the cast throws and the function returns False.
    ''' </summary>
    Public Shared Function UpdateOutputProperties(ByVal envMgr As IGPEnvironmentManager, ByVal inputGPValue As IGPValue, ByRef outputGPValue As IGPValue) As Boolean
        Dim spRef As ISpatialReference
        Dim env As IEnvelope
        Try
            '//update the coordinate system and extent environments of the ouput
            If outputGPValue.IsEmpty Then
                ' An empty output, such as one the user has not yet named, is left untouched and
                ' still counts as success.
                Return True
            End If

            Dim inGPDataset As IDEGeoDataset = inputGPValue
            Dim outGPDataset As IDEGeoDataset = outputGPValue
            Dim gpCoordSys As IGPCoordinateSystem
            Dim gpEnvironment As IGPEnvironment
            Dim gpExtent As IGPExtent
            Dim pointCount As Integer

            gpEnvironment = envMgr.FindEnvironment(K_ENVNAME_COORDSYS)
            ' An explicit output coordinate system environment wins over the input's own spatial
            ' reference.
            If (gpEnvironment.Value.IsEmpty) Then
                '//get the coordinate system of the input data
                spRef = inGPDataset.SpatialReference
            Else
                gpCoordSys = gpEnvironment.Value
                spRef = gpCoordSys.SpatialReference
            End If

            '//Set the coordinate system of the output data
            outGPDataset.SpatialReference = spRef

            '//set the extent of the output data (to the extent environemnt)
            gpEnvironment = envMgr.FindEnvironment(K_ENVNAME_EXTENT)
            If (gpEnvironment.Value.IsEmpty) Then
                '//get the extent of the input data
                env = inGPDataset.Extent
            Else
                gpExtent = gpEnvironment.Value
                ' GetExtent fills pointCount as an out value, but only the returned envelope is
                ' used.
                env = gpExtent.GetExtent(pointCount)
            End If
            outGPDataset.Extent = env

            Return True
        Catch exp As Exception

        Finally
            ' This Finally block runs on both the success path and the exception path, so the
            ' local COM references are released either way.
            If Not spRef Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(spRef)
                spRef = Nothing
            End If
            If Not env Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(env)
                env = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Adds to the table schema held in a parameter's value every field of apLayer that the value
    ''' does not already contain, and then writes the value back into the parameter. The work is
    ''' done on a clone, so the parameter only changes when PackGPValue runs.
    ''' </summary>
    Public Shared Function UpdateGPParameterWithFields(ByRef gpPararam As IGPParameter, ByVal apLayer As ApLayer) As Boolean

        Try
            Dim gpValue As IGPValue = m_gpUtilities.UnpackGPValue(gpPararam)

            Dim cloneClone As IClone = gpValue
            Dim gpValueClone As IGPValue = cloneClone.Clone()

            Dim inputDETable As IDETable = m_gpUtilities.DecodeDETable(gpValueClone)

            Dim layerFields As ApFields = apLayer.Fields
            Dim outField As IField
            Dim fieldEdit As IFieldEdit
            Dim fieldsEdit As IFieldsEdit

            ' When the value does not decode as a DE table, nothing is packed and the parameter
            ' stays as it was, yet the function still returns True.
            If Not (inputDETable Is Nothing) Then
                For Each layerField As ApField In layerFields.Values
                    outField = m_gpUtilities.FindField(gpValueClone, layerField.Name)
                    ' A field that already exists is matched by name only, so its type is not
                    ' checked or changed.
                    If outField Is Nothing Then
                        fieldsEdit = inputDETable.Fields
                        fieldEdit = New Field
                        fieldEdit.Name = layerField.Name
                        fieldEdit.Type = layerField.FieldType

                        '//Add the field to the table
                        fieldsEdit.AddField(fieldEdit)
                        inputDETable.Fields = fieldsEdit
                    End If
                    ' Packing runs on every loop pass, whether or not a field was added. If
                    ' apLayer has no fields, the parameter is never repacked.
                    m_gpUtilities.PackGPValue(gpValueClone, gpPararam)
                Next
            End If
            Return True
        Catch ex As Exception

        End Try
    End Function
    ''' <summary>
    ''' Works like the two-argument overload, except that each missing field takes its name and type
    ''' from ahdApLayer's field with the same tag name.
    ''' </summary>
    Public Shared Function UpdateGPParameterWithFields(ByRef gpPararam As IGPParameter, ByVal apLayer As ApLayer, ByVal ahdApLayer As ApLayer) As Boolean

        Try
            Dim gpValue As IGPValue = m_gpUtilities.UnpackGPValue(gpPararam)

            Dim cloneClone As IClone = gpValue
            Dim gpValueClone As IGPValue = cloneClone.Clone()

            Dim inputDETable As IDETable = m_gpUtilities.DecodeDETable(gpValueClone)

            Dim layerFields As ApFields = apLayer.Fields
            Dim ahdApFields As ApFields = ahdApLayer.Fields
            Dim apFieldSrc As ApField

            Dim outField As IField
            Dim fieldEdit As IFieldEdit
            Dim fieldsEdit As IFieldsEdit
            If Not (inputDETable Is Nothing) Then
                For Each layerField As ApField In layerFields.Values
                    outField = m_gpUtilities.FindField(gpValueClone, layerField.Name)
                    ' The existence check uses apLayer's field name, but the field that gets added
                    ' uses the name of the ahdApLayer field found by tag. When the two names
                    ' differ, a later call adds the field again.
                    If outField Is Nothing Then
                        apFieldSrc = ahdApLayer.Fields.GetApFieldByTagName(layerField.TagName)
                        fieldsEdit = inputDETable.Fields
                        fieldEdit = New Field
                        fieldEdit.Name = apFieldSrc.Name
                        fieldEdit.Type = apFieldSrc.FieldType

                        '//Add the field to the table
                        fieldsEdit.AddField(fieldEdit)
                        inputDETable.Fields = fieldsEdit
                    End If
                    m_gpUtilities.PackGPValue(gpValueClone, gpPararam)
                Next
            End If
            Return True
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Copies a clone of the input parameter's value into the output parameter, but only when that
    ''' value decodes as a DE table. Otherwise the output is left unchanged, and the result is True
    ''' in both cases.
    ''' </summary>
    Public Shared Function UpdateOutputDETableWithInput(ByRef gpInputPararam As IGPParameter, ByRef gpOutputPararam As IGPParameter) As Boolean
        Try

            Dim gpInputValue As IGPValue = m_gpUtilities.UnpackGPValue(gpInputPararam)
            Dim cloneClone As IClone = gpInputValue
            Dim gpValueClone As IGPValue = cloneClone.Clone()

            Dim outputDETable As IDETable = m_gpUtilities.DecodeDETable(gpValueClone)
            If Not (outputDETable Is Nothing) Then
                m_gpUtilities.PackGPValue(gpValueClone, gpOutputPararam)
            End If
            Return True
        Catch ex As Exception

        End Try
    End Function
    ''' <summary>
    ''' Builds a two-entry coded value domain that maps GP booleans True and False to the given
    ''' display strings. It returns Nothing if building fails.
    ''' </summary>
    Public Shared Function ReturnBooleanDomain(ByVal trueString As String, ByVal falseString As String) As IGPDomain
        Try
            '//create a boolean domain
            Dim gpCodedValueDomain As IGPCodedValueDomain = New GPCodedValueDomain

            Dim gpTrue As IGPBoolean = New GPBoolean
            gpTrue.Value = True

            Dim gpFalse As IGPBoolean = New GPBoolean
            gpFalse.Value = False

            gpCodedValueDomain.AddCode(gpTrue, trueString)
            gpCodedValueDomain.AddCode(gpFalse, falseString)

            Return gpCodedValueDomain
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Each string serves as both the code and the display name. A Nothing array makes For Each
    ''' throw, and Nothing is returned.
    ''' </summary>
    Public Shared Function ReturnStringDomain(ByVal value() As String) As IGPDomain
        Try
            '//Create the coded value domain for
            Dim gpCodedValueDomain As IGPCodedValueDomain = New GPCodedValueDomain
            For Each indivValue As String In value
                gpCodedValueDomain.AddStringCode(indivValue, indivValue)
            Next

            Return gpCodedValueDomain
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds the same domain as ReturnStringDomain but returns it typed as IGPCodedValueDomain, so
    ''' callers can add more codes.
    ''' </summary>
    Public Shared Function ReturnStringCodeValueDomain(ByVal value() As String) As IGPCodedValueDomain
        Try
            '//Create the coded value domain for
            Dim gpCodedValueDomain As IGPCodedValueDomain = New GPCodedValueDomain
            Dim indivValue As String
            For Each indivValue In value
                gpCodedValueDomain.AddStringCode(indivValue, indivValue)
            Next

            Return gpCodedValueDomain
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds a field domain that accepts only double, long integer, float and short integer
    ''' fields. It also excludes by name the geometry-derived area and length fields and the usual
    ''' object ID fields. On an exception, the function falls through and returns Nothing.
    ''' </summary>
    Public Shared Function ReturnNumericFieldDomain() As IGPDomain
        Try
            '//Create the coded value domain for
            Dim gpFieldDomain As IGPFieldDomain = New GPFieldDomain
            gpFieldDomain.AddExcludeField("Shape_Area")
            gpFieldDomain.AddExcludeField("Shape_Length")
            gpFieldDomain.AddExcludeField(ApConfig.FN_OBJECTID)
            gpFieldDomain.AddExcludeField("OID")
            gpFieldDomain.AddExcludeField("FID")
            gpFieldDomain.AddType(esriFieldType.esriFieldTypeDouble)
            gpFieldDomain.AddType(esriFieldType.esriFieldTypeInteger)
            gpFieldDomain.AddType(esriFieldType.esriFieldTypeSingle)
            gpFieldDomain.AddType(esriFieldType.esriFieldTypeSmallInteger)

            Return gpFieldDomain
        Catch ex As Exception

        End Try
    End Function



    ''' <summary>
    ''' The new element is inserted as the first child, not appended. If parentNode has no children,
    ''' FirstChild is Nothing and InsertBefore places the element at the end, which makes it the
    ''' only child. parentNode must belong to a document, because OwnerDocument is Nothing for an
    ''' XmlDocument itself.
    ''' </summary>
    Public Shared Function CreateAppendElement(ByVal parentNode As XmlNode, ByVal name As String, Optional ByVal innerText As String = Nothing) As Xml.XmlNode
        Dim reVal As XmlNode
        '//insert an element right after the root node designating the type of command (Append, Update, etc)
        Dim xtExtend As Xml.XmlElement = parentNode.OwnerDocument.CreateElement(name)
        ' Passing Nothing leaves the element empty, with no text node.
        If Not (innerText Is Nothing) Then
            xtExtend.InnerText = innerText
        End If

        reVal = parentNode.InsertBefore(xtExtend, parentNode.FirstChild)
        Return reVal
    End Function

    Public Shared Function CreateAndInsertNode(ByVal parentNode As XmlNode, ByVal name As String) As Xml.XmlNode
        '//insert an element right after the end of the function element designating the function name and version
        Try
            ' LastChild.NextSibling is always Nothing, so both branches call InsertBefore with a
            ' Nothing reference. In both cases the new element is appended as the last child.
            Dim lastChildXmlNode As Xml.XmlNode = parentNode.LastChild
            Dim newXmlElement As Xml.XmlElement = parentNode.OwnerDocument.CreateElement(name)

            If lastChildXmlNode Is Nothing Then
                Return parentNode.InsertBefore(newXmlElement, lastChildXmlNode)
            End If

            Return parentNode.InsertBefore(newXmlElement, lastChildXmlNode.NextSibling)
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Adds the tagged field to the layer's target feature class through AddField_management.
    ''' exMessage must be empty on entry, because any earlier text makes the function return False
    ''' at the type check.
    ''' </summary>
    Public Shared Function AddFieldGP(ByVal apLayer As ApLayer, ByVal fieldTag As String, ByRef exMessage As String) As Boolean
        Try

            Dim layerField As ApField
            layerField = apLayer.Fields.GetApFieldByTagName(fieldTag)

            Dim theFieldType As String
            ' ReturnFieldTypeString sets the message only when it throws. An unmapped field type
            ' yields "" without a message, so the tool receives an empty type and reports its own
            ' error.
            theFieldType = ReturnFieldTypeString(layerField.FieldType, exMessage)
            If (exMessage <> "") Then
                Return False
            End If

            Dim targetPath As String
            ' Builds the path from the target location, then the optional dataset, then the layer
            ' name. For example, location "Base.gdb", dataset "Net" and layer "Pipes" give
            ' "Base.gdb\Net\Pipes", and an empty dataset gives "Base.gdb\Pipes".
            If (apLayer.TargetDataset <> "") Then
                targetPath = apLayer.TargetLocation & "\" & apLayer.TargetDataset
            Else
                targetPath = apLayer.TargetLocation
            End If

            Dim theVarArray As IVariantArray

            theVarArray = New VarArray
            theVarArray.Add(targetPath & "\" & apLayer.Name)
            theVarArray.Add(layerField.Name)
            theVarArray.Add(theFieldType)

            ' The positional tool arguments are precision, scale and length in that order.
            ' FieldWidth fills both precision and length, and Decimals fills scale. An empty
            ' string leaves a value at the tool's default.
            If layerField.FieldWidth > 0 Then
                theVarArray.Add(layerField.FieldWidth)
            Else
                theVarArray.Add("")
            End If

            If layerField.Decimals > 0 Then
                theVarArray.Add(layerField.Decimals)
            Else
                theVarArray.Add("")
            End If

            If layerField.FieldWidth > 0 Then
                theVarArray.Add(layerField.FieldWidth)
            Else
                theVarArray.Add("")
            End If
            theVarArray.Add(layerField.AliasName)
            theVarArray.Add("NULLABLE")
            theVarArray.Add("")
            theVarArray.Add(layerField.DomainName)

            Dim gp As New ESRI.ArcGIS.Geoprocessing.GeoProcessor
            Dim pGPResult As ESRI.ArcGIS.Geoprocessing.IGeoProcessorResult
            pGPResult = gp.Execute("AddField_management", theVarArray, Nothing)

            ' Severity below 2 means the result held only messages or warnings. An error fills
            ' exMessage, and the function returns its default False.
            If (pGPResult.MaxSeverity < 2) Then
                '//success
                Return True
            Else
                exMessage = ReturnGPMessages(pGPResult)
            End If

        Catch exp As Exception
            exMessage = exp.ToString
        End Try
    End Function

    ''' <summary>
    ''' Adds a field directly through ArcObjects, with no message output. Any failure returns False.
    ''' </summary>
    Public Shared Function AddFieldAO(ByRef inputTable As ITable, ByVal fieldName As String, ByVal fieldType As esriFieldType, _
                                      ByVal isNullable As Boolean, ByVal fieldLength As Integer, ByVal decimalPlace As Integer, Optional ByVal fieldAlias As String = "") As Boolean
        Try

            Dim newFieldEdit As ESRI.ArcGIS.Geodatabase.IFieldEdit = New Field
            newFieldEdit.Type = fieldType
            newFieldEdit.Name = fieldName
            newFieldEdit.IsNullable = isNullable
            If fieldAlias <> "" Then
                newFieldEdit.AliasName = fieldAlias
            End If

            ' Floating-point types take their size as precision and scale, and all other types
            ' take it as length. For example, a Double with fieldLength 10 and decimalPlace 2 gets
            ' precision 10 and scale 2, while a String with fieldLength 50 gets length 50.
            If fieldType = esriFieldType.esriFieldTypeDouble Or fieldType = esriFieldType.esriFieldTypeSingle Then
                newFieldEdit.Scale = decimalPlace
                newFieldEdit.Precision = fieldLength
            Else
                newFieldEdit.Length = fieldLength
            End If

            '//Add the field to the input table
            inputTable.AddField(newFieldEdit)
            Return True
        Catch ex As Exception

        End Try
    End Function
    ''' <summary>
    ''' Adds the tagged field of aplayer directly to the table. If the field names a domain, that
    ''' domain is attached, and it is first copied into the table's workspace when the workspace
    ''' does not already have it.
    ''' </summary>
    Public Shared Function AddFieldAO(ByRef inputTable As ITable, ByVal aplayer As ApLayer, ByVal fieldTag As String, ByRef exMessage As String) As Boolean
        Try
            Dim layerField As ApField
            layerField = aplayer.Fields.GetApFieldByTagName(fieldTag)
            Dim newaolfield As ESRI.ArcGIS.Geodatabase.IFieldEdit
            Dim newDomain As IDomain

            ' Domain errors are swallowed by this inner Try, so the field is still added, only
            ' without a domain.
            Try
                If layerField.DomainName <> "" Then
                    '/. Set domain
                    Dim ipDataset As IDataset = CType(inputTable, IDataset)
                    Dim ipWorkspace As IWorkspace = ipDataset.Workspace
                    Dim pWSpaceDomain As IWorkspaceDomains = CType(ipWorkspace, IWorkspaceDomains)
                    newDomain = pWSpaceDomain.DomainByName(layerField.DomainName)
                    ' When the domain is missing from the table's workspace, it is looked up in
                    ' the schema workspace. The domain is cloned before AddDomain, so the copy
                    ' added to the target workspace is separate from the schema workspace's
                    ' object.
                    If newDomain Is Nothing Then
                        Dim aplayerWS As IWorkspace = ApConfigWork.apProgMgr.GetSchemaWorkspace(ApConfig.ConfigNodeName(""))
                        If Not aplayerWS Is Nothing Then
                            Dim pWDomains As IWorkspaceDomains = CType(aplayerWS, IWorkspaceDomains)
                            newDomain = pWDomains.DomainByName(layerField.DomainName)
                            If Not newDomain Is Nothing Then
                                Dim ipClone As IClone = newDomain
                                newDomain = CType(ipClone.Clone, IDomain)
                                pWSpaceDomain.AddDomain(newDomain)
                            End If
                        End If


                    End If
                End If


            Catch ex As Exception

            End Try

            newaolfield = New Field
            newaolfield.Type = layerField.FieldType
            newaolfield.Name = layerField.Name
            ' The field is always nullable. Length is taken from FieldWidth whatever the type, so
            ' no precision or scale is set for numeric fields.
            newaolfield.IsNullable = True
            newaolfield.AliasName = layerField.AliasName
            newaolfield.Length = layerField.FieldWidth
            If Not newDomain Is Nothing Then
                newaolfield.Domain = newDomain
            End If

            inputTable.AddField(newaolfield)
            Return True
        Catch ex As Exception
            exMessage = ex.ToString
            Return False
        Finally

        End Try
    End Function
    ''' <summary>
    ''' Adds a field through AddField_management to the dataset at layerFullName. Precision, scale
    ''' and length are passed empty, so the tool's defaults apply. As with the other overload,
    ''' exMessage must be empty on entry.
    ''' </summary>
    Public Shared Function AddFieldGP(ByVal layerFullName As String, ByVal apField As ApField, ByRef exMessage As String) As Boolean
        Try
            Dim theFieldType As String
            theFieldType = ReturnFieldTypeString(apField.FieldType, exMessage)
            If (exMessage <> "") Then
                Return False
            End If

            Dim theVarArray As IVariantArray

            theVarArray = New VarArray
            theVarArray.Add(layerFullName)
            theVarArray.Add(apField.Name)
            theVarArray.Add(theFieldType)
            theVarArray.Add("")
            theVarArray.Add("")
            theVarArray.Add("")
            theVarArray.Add(apField.AliasName)
            theVarArray.Add("NULLABLE")
            theVarArray.Add("")
            theVarArray.Add(apField.DomainName)

            Dim gp As New ESRI.ArcGIS.Geoprocessing.GeoProcessor
            Dim pGPResult As ESRI.ArcGIS.Geoprocessing.IGeoProcessorResult
            pGPResult = gp.Execute("AddField_management", theVarArray, Nothing)


            If (pGPResult.MaxSeverity < 2) Then
                '//success
                Return True
            Else
                exMessage = ReturnGPMessages(pGPResult)
            End If

        Catch ex As Exception
            exMessage = ex.ToString
        End Try
    End Function
    ''' <summary>
    ''' Maps an esriFieldType to the field type keyword used by the geoprocessing tools. Types
    ''' without a case, such as geometry or GUID, return "" and leave exceptionMessage untouched.
    ''' </summary>
    Public Shared Function ReturnFieldTypeString(ByVal fieldType As esriFieldType, ByRef exceptionMessage As String) As String
        Try
            Dim reVal As String = ""
            Select Case fieldType
                Case esriFieldType.esriFieldTypeInteger
                    reVal = "LONG"
                Case esriFieldType.esriFieldTypeString
                    reVal = "TEXT"
                Case esriFieldType.esriFieldTypeSingle
                    reVal = "FLOAT"
                Case esriFieldType.esriFieldTypeDouble
                    reVal = "DOUBLE"
                Case esriFieldType.esriFieldTypeSmallInteger
                    reVal = "SHORT"
                Case esriFieldType.esriFieldTypeDate
                    reVal = "DATE"
                Case esriFieldType.esriFieldTypeBlob
                    reVal = "BLOB"
                Case esriFieldType.esriFieldTypeRaster
                    reVal = "RASTER"
            End Select
            Return reVal
        Catch exp As Exception
            exceptionMessage = exp.Message & "," & exp.StackTrace
            Return ""
        Finally

        End Try

    End Function

    ''' <summary>
    ''' Converts the layer's Z and M flags into the ENABLED or DISABLED keywords and builds the
    ''' target path the same way AddFieldGP does. It then hands the work to the path-based
    ''' CreateFeatureClassGP overload. Any flag value other than Yes gives "DISABLED".
    ''' </summary>
    Public Shared Function CreateFeatureClassGP(ByVal apLayer As ApLayer, ByRef exMessage As String, Optional ByVal spref As ISpatialReference = Nothing) As IFeatureClass
        Try
            Dim hasZ As String
            Dim hasM As String
            If (apLayer.HasZ = ApLayer.ApHas.Yes) Then
                hasZ = FN_ENABLED
            Else
                hasZ = "DISABLED"
            End If

            If (apLayer.HasM = ApLayer.ApHas.Yes) Then
                hasM = FN_ENABLED
            Else
                hasM = "DISABLED"
            End If

            Dim targetPath As String
            If (apLayer.TargetDataset <> "") Then
                targetPath = apLayer.TargetLocation & "\" & apLayer.TargetDataset
            Else
                targetPath = apLayer.TargetLocation
            End If

            CreateFeatureClassGP = CreateFeatureClassGP(targetPath, apLayer.Name, _
                                                        apLayer.ShapeType, exMessage, "", hasZ, hasM, spref, False)
        Catch ex As Exception
            exMessage = ex.ToString
        End Try
    End Function


    ''' <summary>
    ''' Runs CreateTable_management in datapath and returns True when the result severity is below
    ''' 2. Otherwise it returns the default False, with the tool messages or the exception text in
    ''' exMessage.
    ''' </summary>
    Public Shared Function CreateTableGP(ByVal datapath As String, ByVal name As String, ByRef exMessage As String) As Boolean
        Try

            '//create a variant array for the parameters for the Create Table tool
            Dim theVarArray As IVariantArray = New VarArray
            theVarArray.Add(datapath)
            theVarArray.Add(name)

            Dim gp As New ESRI.ArcGIS.Geoprocessing.GeoProcessor
            Dim pGPResult As ESRI.ArcGIS.Geoprocessing.IGeoProcessorResult
            pGPResult = gp.Execute("CreateTable_management", theVarArray, Nothing)

            If (pGPResult.MaxSeverity < 2) Then
                '//success
                Return True
            Else
                exMessage = ReturnGPMessages(pGPResult)
            End If

        Catch exp As Exception
            exMessage = exp.ToString
        End Try
    End Function
    ''' <summary>
    ''' Creates the table directly under TargetLocation, ignoring TargetDataset. It then opens the
    ''' table at that path even when the tool reported errors, so callers must check exMessage,
    ''' which is cleared on success.
    ''' </summary>
    Public Shared Function CreateTableGP(ByVal apLayer As ApLayer, ByRef exMessage As String) As ITable
        Try
            Dim gpUtilities As IGPUtilities = New GPUtilities
            '//create a variant array for the parameters for the Create Table tool
            Dim theVarArray As IVariantArray = New VarArray
            theVarArray.Add(apLayer.TargetLocation)
            theVarArray.Add(apLayer.Name)

            Dim gp As New ESRI.ArcGIS.Geoprocessing.GeoProcessor
            Dim pGPResult As ESRI.ArcGIS.Geoprocessing.IGeoProcessorResult
            pGPResult = gp.Execute("CreateTable_management", theVarArray, Nothing)

            If (pGPResult.MaxSeverity < 2) Then
                '//success
                exMessage = ""
            Else
                exMessage = ReturnGPMessages(pGPResult)
            End If
            ' If opening the table throws, the catch replaces any tool messages with the exception
            ' text and the function returns Nothing.
            Return gpUtilities.OpenTableFromString(apLayer.TargetLocation & "\" & apLayer.Name)

        Catch exp As Exception
            exMessage = exp.ToString
        End Try
    End Function

#End Region

End Class
