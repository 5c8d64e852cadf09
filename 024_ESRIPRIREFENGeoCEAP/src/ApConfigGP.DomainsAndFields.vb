' Static helpers for configuring geoprocessing tools. They build GP domains (coded Boolean and
' string lists, numeric field filters), shape output GP parameter values from an input value or
' from ApLayer/ApField definitions, edit XML configuration nodes, and create tables, feature
' classes and fields, either through GeoProcessor tools or directly through geodatabase objects.
' The tool-based methods share one pattern: they pack positional arguments into a VarArray,
' execute the tool, treat a MaxSeverity below 2 as success, and otherwise copy ReturnGPMessages
' text into the ByRef exMessage. Most methods catch exceptions and report failure through a False
' or Nothing return or that message string. The parameter-editing helpers use the shared
' m_gpUtilities to unpack, clone and repack values.
Imports System.Xml
Imports System.Windows.Forms
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Geoprocessing


Partial Public Class ApConfigGP
    Inherits ApConfig

    '設定指定属性值
    Public Shared Function UpdateAttribute(ByRef xmlNode As XmlNode, _
                                ByVal name As String, _
                                ByVal value As String) As Boolean
        ' A Nothing node returns False at once. Any exception, such as a node that is not an
        ' XmlElement, skips the Return, so the function yields the Boolean default False.
        Try
            If xmlNode Is Nothing Then Return False

            Dim xmlAttr As Xml.XmlNode
            xmlAttr = xmlNode.Attributes.GetNamedItem(name)
            ' An existing attribute node is overwritten in place; only a missing attribute is
            ' added through SetAttribute, which needs the element cast.
            If xmlAttr Is Nothing Then
                CType(xmlNode, Xml.XmlElement).SetAttribute(name, value)
            Else
                xmlAttr.Value = value
            End If

            Return True
        Catch ex As Exception

        End Try
    End Function

    '設定GPValue属性
    Public Shared Function UpdateOutputProperties(ByVal envMgr As IGPEnvironmentManager, _
                                    ByVal inputGPValue As IGPValue, _
                                   ByRef outputGPValue As IGPValue) As Boolean
        ' Declared outside the Try so that the Finally block can see them.
        Dim sr As ISpatialReference
        Dim ext As IEnvelope
        Try

            ' An empty output value has nothing to derive from, so it counts as success without
            ' touching the environments.
            If outputGPValue.IsEmpty() Then Return True

            ' Both values must support IDEGeoDataset; if either cast fails, control goes to the
            ' Catch and the function returns the default False.
            Dim pDocDS1 As IDEGeoDataset = CType(inputGPValue, IDEGeoDataset)
            Dim pDocDS2 As IDEGeoDataset = CType(outputGPValue, IDEGeoDataset)

            Dim gpEnv As IGPEnvironment
            Dim extType As Object

            ' A coordinate-system environment overrides the input. For example, with the
            ' environment left empty, the output takes the input dataset's spatial reference; with
            ' it set, the output takes the environment's.
            gpEnv = envMgr.FindEnvironment(K_ENVNAME_COORDSYS)
            If (gpEnv.Value.IsEmpty = True) Then
                sr = pDocDS1.SpatialReference
            Else
                sr = CType(gpEnv.Value, IGPCoordinateSystem).SpatialReference
            End If
            pDocDS2.SpatialReference = sr

            ' Extent follows the same rule: the environment value wins, and the input's extent is
            ' used only when the environment is empty.
            gpEnv = envMgr.FindEnvironment(K_ENVNAME_EXTENT)
            If (gpEnv.Value.IsEmpty = True) Then
                ext = pDocDS1.Extent
            Else
                ' GetExtent fills extType by reference, but only the returned envelope is used
                ' afterwards.
                ext = CType(gpEnv.Value, IGPExtent).GetExtent(extType)
            End If
            pDocDS2.Extent = ext
            Return True
        Catch ex As Exception

        Finally
            If Not sr Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(sr)
                sr = Nothing
            End If
            If Not ext Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(ext)
                ext = Nothing
            End If

        End Try
    End Function

    ' reason：Executing Create freature class by API, if output has chinese dbf name. it always throw error "::COleDispachDriver unknow name"
    Public Shared Function UpdateGPParameterWithFields(ByRef gpPararam As IGPParameter, _
                                                        ByVal apLayer As ApLayer) As Boolean
        ' The unpacked value is cloned, so fields are added to a copy that is then packed back
        ' into gpPararam rather than edited in place.
        Try
            Dim gpValue As IGPValue = CType(CType(m_gpUtilities.UnpackGPValue(gpPararam), IClone).Clone, IGPValue)
            ' If the value does not decode as a table description, the loop is skipped and the
            ' parameter is left unchanged, but the function still returns True.
            Dim pTable As IDETable = m_gpUtilities.DecodeDETable(gpValue)
            Dim apFlds As ApFields = apLayer.Fields
            Dim apFld As ApField
            If Not pTable Is Nothing Then
                '输入GP参数没字段，创建与图层定义一致的参数
                For Each apFld In apFlds.Values
                    ' A field is appended only when no field with the layer field's name exists.
                    ' It gets just a name and type, so length, alias and nullability stay at the
                    ' Field defaults.
                    Dim pField As IField = m_gpUtilities.FindField(gpValue, apFld.Name)
                    If pField Is Nothing Then
                        Dim pFields As IFieldsEdit = CType(pTable.Fields, IFieldsEdit)
                        Dim pFieldEdit As IFieldEdit = New Field
                        pFieldEdit.Name_2 = apFld.Name
                        pFieldEdit.Type_2 = apFld.FieldType
                        pFields.AddField(CType(pFieldEdit, IField))
                        ' The edited collection is assigned back to the table description so that
                        ' the clone carries the new field.
                        pTable.Fields = CType(pFields, IFields)
                    End If
                    ' The clone is repacked on every pass, so the parameter ends up holding all
                    ' fields added by the last iteration.
                    m_gpUtilities.PackGPValue(gpValue, gpPararam)


                Next
            End If
            Return True
        Catch ex As Exception

        End Try
    End Function

    ' reason：Executing Create freature class by API, if output has chinese dbf name. it always throw error "::COleDispachDriver unknow name"
    Public Shared Function UpdateGPParameterWithFields(ByRef gpPararam As IGPParameter, _
                                                        ByVal apLayer As ApLayer, _
                                                        ByVal ahdApLayer As ApLayer) As Boolean
        ' Same flow as the two-argument overload, except that a missing field takes its name and
        ' type from ahdApLayer's field with the same TagName, falling back to apLayer's own field
        ' when no match exists.
        Try
            Dim gpValue As IGPValue = CType(CType(m_gpUtilities.UnpackGPValue(gpPararam), IClone).Clone, IGPValue)
            Dim pTable As IDETable = m_gpUtilities.DecodeDETable(gpValue)
            Dim apFlds As ApFields = apLayer.Fields
            Dim apHDFlds As ApFields = ahdApLayer.Fields
            Dim apFld As ApField
            Dim apHD_Fld As ApField
            If Not pTable Is Nothing Then
                '输入GP参数没字段，创建与图层定义一致的参数
                For Each apFld In apFlds.Values
                    Dim pField As IField = m_gpUtilities.FindField(gpValue, apFld.Name)
                    If pField Is Nothing Then
                        '20170508 因为GP输出参数数据类型有时候读取Definition xml 里的类型是LONG，导致后面的程序读取数据问题
                        apHD_Fld = ahdApLayer.Fields.GetApFieldByTagName(apFld.TagName)

                        Dim pFields As IFieldsEdit = CType(pTable.Fields, IFieldsEdit)
                        Dim pFieldEdit As IFieldEdit = New Field
                        ' For example, if apLayer has AREA (tag A1, Integer) and ahdApLayer has
                        ' tag A1 defined as AREA_X of type Double, the added field is AREA_X as
                        ' Double.
                        If Not apHD_Fld Is Nothing Then
                            pFieldEdit.Name_2 = apHD_Fld.Name
                            pFieldEdit.Type_2 = apHD_Fld.FieldType
                        Else
                            pFieldEdit.Name_2 = apFld.Name
                            pFieldEdit.Type_2 = apFld.FieldType
                        End If
                        pFields.AddField(CType(pFieldEdit, IField))
                        pTable.Fields = CType(pFields, IFields)
                    End If
                    m_gpUtilities.PackGPValue(gpValue, gpPararam)
                Next

            End If
            Return True
        Catch ex As Exception

        End Try
    End Function
    ''' <summary>
    ''' Copies a clone of the input parameter's value into the output parameter, but only when it
    ''' decodes as a table description. Otherwise the output is untouched and True is still
    ''' returned.
    ''' </summary>
    Public Shared Function UpdateOutputDETableWithInput(ByRef gpInputPararam As IGPParameter, ByRef gpOutputPararam As IGPParameter) As Boolean
        Try
            Dim gpValue As IGPValue = CType(CType(m_gpUtilities.UnpackGPValue(gpInputPararam), IClone).Clone, IGPValue)
            Dim pTable As IDETable = m_gpUtilities.DecodeDETable(gpValue)

            If Not pTable Is Nothing Then
                m_gpUtilities.PackGPValue(gpValue, gpOutputPararam)
            End If
            Return True
        Catch ex As Exception

        End Try
    End Function
    ''' <summary>
    ''' Builds a coded-value domain mapping a GPBoolean True to trueString and False to falseString,
    ''' e.g. ("YES", "NO") shows those two labels for a Boolean parameter.
    ''' </summary>
    Public Shared Function ReturnBooleanDomain(ByVal trueString As String, ByVal falseString As String) As IGPDomain

        Try
            Dim pGPCVD As GPCodedValueDomain = New GPCodedValueDomain
            Dim gpTrue As IGPBoolean = New GPBoolean
            gpTrue.Value = True

            Dim gpFalse As IGPBoolean = New GPBoolean
            gpFalse.Value = False

            CType(pGPCVD, IGPCodedValueDomain).AddCode(CType(gpTrue, IGPValue), trueString)
            CType(pGPCVD, IGPCodedValueDomain).AddCode(CType(gpFalse, IGPValue), falseString)

            Return CType(pGPCVD, IGPDomain)
        Catch ex As Exception
            ' Any failure while building the domain gives Nothing rather than a partial domain.
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Each array element becomes both the code and its display name. An empty array gives an empty
    ''' domain, and a Nothing array throws inside the Try, so the result is Nothing.
    ''' </summary>
    Public Shared Function ReturnStringDomain(ByVal value As String()) As IGPDomain

        Try
            Dim pGPCVD As IGPCodedValueDomain = New GPCodedValueDomain
            For Each sf As String In value
                pGPCVD.AddStringCode(sf, sf)
            Next

            Return CType(pGPCVD, IGPDomain)
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Same construction as ReturnStringDomain, but returns the coded-value interface so that
    ''' callers can keep adding codes.
    ''' </summary>
    Public Shared Function ReturnStringCodeValueDomain(ByVal value As String()) As IGPCodedValueDomain

        Try
            Dim pGPCVD As IGPCodedValueDomain = New GPCodedValueDomain
            For Each sf As String In value
                pGPCVD.AddStringCode(sf, sf)
            Next

            Return pGPCVD
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' iExcludeFields picks a filter mode. 0 excludes Shape_Area, Shape_Length and FID; 1 excludes
    ''' only FID; 2 excludes the two shape measures and admits OID fields; 3 only admits OID fields.
    ''' Any other value adds no exclusions.
    ''' </summary>
    Public Shared Function ReturnNumericFieldDomain(Optional ByVal iExcludeFields As Integer = 0) As IGPDomain
        Try
            Dim gpFieldDomain As IGPFieldDomain = New GPFieldDomain
            If iExcludeFields = 0 Then
                gpFieldDomain.AddExcludeField("Shape_Area")
                gpFieldDomain.AddExcludeField("Shape_Length")
                gpFieldDomain.AddExcludeField("FID")
            ElseIf iExcludeFields = 1 Then
                gpFieldDomain.AddExcludeField("FID")
            ElseIf iExcludeFields = 2 Then
                gpFieldDomain.AddExcludeField("Shape_Area")
                gpFieldDomain.AddExcludeField("Shape_Length")
                gpFieldDomain.AddType(esriFieldType.esriFieldTypeOID)
            ElseIf iExcludeFields = 3 Then
                gpFieldDomain.AddType(esriFieldType.esriFieldTypeOID)
            End If

            ' The four numeric types are added in every mode, so the domain always offers Double,
            ' Integer, Single and SmallInteger fields.
            gpFieldDomain.AddType(esriFieldType.esriFieldTypeDouble)
            gpFieldDomain.AddType(esriFieldType.esriFieldTypeInteger)
            gpFieldDomain.AddType(esriFieldType.esriFieldTypeSingle)
            gpFieldDomain.AddType(esriFieldType.esriFieldTypeSmallInteger)

            Return CType(gpFieldDomain, IGPDomain)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    Public Shared Function CreateAppendElement(ByVal parentNode As XmlNode, _
                               ByVal name As String, _
                               Optional ByVal innerText As String = Nothing) As XmlNode
        ' There is no Try here, so a Nothing parent or a node without an owner document raises to
        ' the caller.
        Dim newElement As Xml.XmlElement = CType(parentNode.OwnerDocument.CreateElement(name), Global.System.Xml.XmlElement)
        If Not innerText Is Nothing Then newElement.InnerText = innerText

        ' The new element goes in as the first child, not the last. With no children, FirstChild
        ' is Nothing and InsertBefore simply appends.
        Return parentNode.InsertBefore(CType(newElement, Xml.XmlNode), parentNode.FirstChild)
    End Function

    Public Shared Function CreateAndInsertNode(ByVal parentNode As XmlNode, _
                                               ByVal name As String) As XmlNode

        Try

            ' Appends after the current last child. Either branch ends up passing Nothing to
            ' InsertBefore (no children, or the last child's NextSibling), which appends. On
            ' failure the result is Nothing.
            Dim lastNode As XmlNode = parentNode.LastChild

            Dim newElement As XmlElement = CType(parentNode.OwnerDocument.CreateElement(name), Global.System.Xml.XmlElement)

            If lastNode Is Nothing Then
                Return parentNode.InsertBefore(CType(newElement, XmlNode), lastNode)
            Else
                Return parentNode.InsertBefore(CType(newElement, XmlNode), lastNode.NextSibling)
            End If

        Catch ex As Exception
        End Try

    End Function
    ''' <summary>
    ''' Resolves the field by TagName, maps its type to a tool keyword, and runs AddField_management
    ''' on the layer's target path. exMessage must be empty on entry, because a non-empty value
    ''' causes an early False return.
    ''' </summary>
    Public Shared Function AddFieldGP(ByVal apLayer As ApLayer, ByVal fieldTag As String, ByRef exMessage As String) As Boolean
        Try
            Dim pApField As ApField = apLayer.Fields.GetApFieldByTagName(fieldTag)
            ' exMessage is only changed here if the mapping throws. An unmapped type yields an
            ' empty type string while leaving the message as it was.
            Dim fieldTypeName As String = ReturnFieldTypeString(pApField.FieldType, exMessage)

            If exMessage <> "" Then
                Return False
            End If

            Dim pTargetLayerName As String
            ' For example, TargetLocation C:\data\a.gdb with TargetDataset DS and Name Roads gives
            ' the input path C:\data\a.gdb\DS\Roads. Without a dataset it is C:\data\a.gdb\Roads.
            If apLayer.TargetDataset <> "" Then
                pTargetLayerName = apLayer.TargetLocation & "\" & apLayer.TargetDataset
            Else
                pTargetLayerName = apLayer.TargetLocation
            End If

            ' Arguments are positional in the tool's parameter order; an empty string leaves that
            ' position at the tool's default.
            Dim pParamArr As IVariantArray = New VarArrayClass
            pParamArr.Add(pTargetLayerName & "\" & apLayer.Name) ''添加数据表.
            pParamArr.Add(pApField.Name) '增加的字段名
            pParamArr.Add(fieldTypeName) '字段类型
            If pApField.FieldWidth > 0 Then
                pParamArr.Add(pApField.FieldWidth())
            Else
                pParamArr.Add("")
            End If
            If pApField.Decimals > 0 Then '小数点位数
                pParamArr.Add(pApField.Decimals)
            Else
                pParamArr.Add("")
            End If
            If pApField.FieldWidth > 0 Then
                pParamArr.Add(pApField.FieldWidth)
            Else
                pParamArr.Add("")
            End If
            pParamArr.Add(pApField.AliasName) '字段的别名
            pParamArr.Add("NULLABLE") '字段名是否可以为空
            pParamArr.Add("")
            pParamArr.Add(pApField.DomainName) '字段的Domain

            Dim pGP As IGeoProcessor = New GeoProcessor
            Dim pGPResult As IGeoProcessorResult
            pGPResult = pGP.Execute("AddField_management", pParamArr, Nothing)

            ' Severity 0 is messages and 1 is warnings, so anything below 2 means the tool raised
            ' no error.
            If (pGPResult.MaxSeverity < 2) Then
                Return True
            Else
                ' After the message is stored, execution falls out of the function, which returns
                ' the default False.
                exMessage = ReturnGPMessages(pGPResult)
            End If

        Catch e As Exception
            exMessage = e.ToString
        End Try
    End Function

    ''' <summary>
    ''' Adds the field directly through ITable instead of the tool, attaching a domain when one can
    ''' be found. Any failure sets exMessage to the exception text and returns False.
    ''' </summary>
    Public Overloads Shared Function AddFieldAO(ByRef inputTable As ITable, ByVal aplayer As ApLayer, ByVal fieldTag As String, ByRef exMessage As String) As Boolean
        Try
            Dim pApField As ApField = aplayer.Fields.GetApFieldByTagName(fieldTag)
            Dim pDomain As IDomain
            ' The domain is looked up in the table's own workspace first. Only if it is missing
            ' there is the schema workspace from apProgMgr searched.
            If pApField.DomainName <> "" Then
                ' Failures during domain lookup are ignored here, so the field is still created,
                ' just without a domain.
                Try
                    Dim workspace As IWorkspace = CType(inputTable, IDataset).Workspace
                    pDomain = CType(workspace, IWorkspaceDomains).DomainByName(pApField.DomainName)
                    If pDomain Is Nothing Then
                        '查询Schema中的Domain
                        Dim sdeworkspace As IWorkspace = apProgMgr.GetSchemaWorkspace(ApConfig.ConfigNodeName)
                        If Not sdeworkspace Is Nothing Then
                            pDomain = CType(sdeworkspace, IWorkspaceDomains).DomainByName(pApField.DomainName)
                            If Not pDomain Is Nothing Then
                                ' A clone of the schema-workspace domain is added to the table's
                                ' workspace so the new field can reference a domain that lives
                                ' there.
                                Dim pClone As IClone = CType(pDomain, IClone)
                                CType(workspace, IWorkspaceDomains).AddDomain(CType(pClone.Clone, IDomain))
                            End If
                        End If
                    End If
                Catch ex As Exception
                End Try
            End If
            Dim fieldEdit As IFieldEdit = New Field
            fieldEdit.Type_2 = pApField.FieldType
            fieldEdit.Name_2 = pApField.Name
            fieldEdit.IsNullable_2 = True
            fieldEdit.AliasName_2 = pApField.AliasName
            ' FieldWidth is converted with CInt, which rounds and throws on overflow; the throw is
            ' reported through the outer Catch.
            fieldEdit.Length_2 = CInt(pApField.FieldWidth)
            If Not pDomain Is Nothing Then
                fieldEdit.Domain = pDomain
            End If
            inputTable.AddField(CType(fieldEdit, IField))
            AddFieldAO = True
        Catch ex As Exception
            exMessage = ex.ToString
            AddFieldAO = False
        End Try

    End Function

    ''' <summary>
    ''' Overload that takes a full layer path and leaves precision, scale and length empty, so the
    ''' tool applies its defaults for the chosen type. Success and failure follow the same severity
    ''' rule as the tag-based version.
    ''' </summary>
    Public Shared Function AddFieldGP(ByVal layerFullName As String, ByVal apField As ApField, ByRef exMessage As String) As Boolean
        Try
            Dim fieldTypeName As String = ReturnFieldTypeString(apField.FieldType, exMessage)

            If exMessage <> "" Then
                Return False
            End If


            Dim pParamArr As IVariantArray = New VarArrayClass
            pParamArr.Add(layerFullName) ''添加数据表.
            pParamArr.Add(apField.Name) '增加的字段名
            pParamArr.Add(fieldTypeName) '字段类型
            pParamArr.Add("")
            pParamArr.Add("") '小数点位数
            pParamArr.Add("") '字段长度
            pParamArr.Add(apField.AliasName) '字段的别名
            pParamArr.Add("NULLABLE") '字段名是否可以为空
            pParamArr.Add("")
            pParamArr.Add(apField.DomainName) '字段的Domain

            Dim pGP As IGeoProcessor = New GeoProcessor
            Dim pGPResult As IGeoProcessorResult
            pGPResult = pGP.Execute("AddField_management", pParamArr, Nothing)

            If (pGPResult.MaxSeverity < 2) Then
                Return True
            Else
                exMessage = ReturnGPMessages(pGPResult)
            End If

        Catch e As Exception
            exMessage = e.ToString
        End Try
    End Function

    ''' <summary>
    ''' Maps an esriFieldType to the AddField keyword. Types not listed, such as OID, Geometry or
    ''' GUID, return an empty string without setting exceptionMessage.
    ''' </summary>
    Public Shared Function ReturnFieldTypeString(ByVal fieldType As esriFieldType, ByRef exceptionMessage As String) As String
        Try

            Dim ftString As String = ""
            Select Case fieldType
                Case esriFieldType.esriFieldTypeInteger
                    ftString = "LONG"
                Case esriFieldType.esriFieldTypeString
                    ftString = "TEXT"
                Case esriFieldType.esriFieldTypeSingle
                    ftString = "FLOAT"
                Case esriFieldType.esriFieldTypeDouble
                    ftString = "DOUBLE"
                Case esriFieldType.esriFieldTypeSmallInteger
                    ftString = "SHORT"
                Case esriFieldType.esriFieldTypeDate
                    ftString = "DATE"
                Case esriFieldType.esriFieldTypeBlob
                    ftString = "BLOB"
                Case esriFieldType.esriFieldTypeRaster
                    ftString = "RASTER"
            End Select
            Return ftString
        Catch exc As Exception
            exceptionMessage = exc.Message & "," & exc.StackTrace
            Return ""
        End Try

    End Function

    Public Shared Function ReturnNumericFields(ByVal pFC As IFeatureClass, ByRef pFieldColl As dCollection) As Boolean
        Try
            ' New entries are keyed by a running count that continues from the collection's
            ' current size. For example, with 2 entries already present and fields OBJECTID, NAME
            ' and AREA (Double), OBJECTID gets key 3 and AREA key 4.
            Dim intCount As Integer = pFieldColl.Count
            Dim ipField As ESRI.ArcGIS.Geodatabase.IField
            Dim ipFields As ESRI.ArcGIS.Geodatabase.IFields
            ipFields = pFC.Fields
            Dim intIndex As Integer
            For intIndex = 0 To ipFields.FieldCount - 1
                ipField = ipFields.Field(intIndex)
                ' Only OID, SmallInteger, Integer, Double and Single fields are taken; names already in
                ' the collection are skipped.
                If ipField.Type = esriFieldType.esriFieldTypeOID Or ipField.Type = esriFieldType.esriFieldTypeSmallInteger Or _
                    ipField.Type = esriFieldType.esriFieldTypeInteger Or _
                    ipField.Type = esriFieldType.esriFieldTypeDouble Or ipField.Type = esriFieldType.esriFieldTypeSingle Then
                    If Not pFieldColl.bValueExist(ipField.Name, False) Then
                        intCount = intCount + 1
                        pFieldColl.Add(ipField.Name, CStr(intCount))
                    End If
                End If
            Next
            Return True
        Catch
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Keeps in pFieldColl only the names found, compared case-insensitively, in every feature
    ''' class of pFCColl. Both collections are read through string keys 1 to Count.
    ''' </summary>
    Public Shared Function ReturnCommonFields(ByVal pFCColl As dCollection, ByRef pFieldColl As dCollection) As Boolean
        Try
            Dim intCount As Integer = pFieldColl.Count
            Dim ipField As ESRI.ArcGIS.Geodatabase.IField
            Dim ipFields As ESRI.ArcGIS.Geodatabase.IFields
            Dim fldindex As Integer
            Dim intIndex As Integer
            Dim blnAdd1 As Boolean
            Dim blnAdd As Boolean
            Dim pFC As IFeatureClass
            Dim strField As String
            For fldindex = 1 To intCount
                blnAdd1 = True
                strField = CStr(pFieldColl.GetValue(CStr(fldindex)))
                ' A field survives only if every feature class has it; the first class without a
                ' match stops the search for that field.
                For IntFC As Integer = 1 To pFCColl.Count
                    pFC = CType(pFCColl.GetValue(CStr(IntFC)), IFeatureClass)
                    blnAdd = False
                    ipFields = pFC.Fields
                    For intIndex = 0 To ipFields.FieldCount - 1
                        ipField = ipFields.Field(intIndex)
                        ' CompareMethod.Text makes the match case-insensitive, so Area and AREA
                        ' count as the same field.
                        If StrComp(strField, ipField.Name, CompareMethod.Text) = 0 Then
                            blnAdd = True
                            Exit For
                        End If
                    Next
                    If Not blnAdd Then
                        blnAdd1 = False
                        Exit For
                    End If
                Next
                If Not blnAdd1 Then
                    ' For example, with fields AREA (key 1) and CODE (key 2) and a second feature
                    ' class lacking CODE, key 2 is removed.
                    pFieldColl.RemoveByKey(CStr(fldindex))
                End If
            Next
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Turns the layer definition into arguments for CreateFeatureClassGP: FN_ENABLED or DISABLED
    ''' for Z and M, and the workspace or workspace\dataset path, together with the layer name,
    ''' shape type and spRef.
    ''' </summary>
    Public Shared Function CreateFeatureClassGP(ByVal apLayer As ApLayer, ByRef exMessage As String, Optional ByVal spRef As ISpatialReference = Nothing) As IFeatureClass
        Try
            Dim strhasZ As String
            If apLayer.HasZ = ESRI.PRIREFEN.ApFramework.ApLayer.ApHas.Yes Then
                strhasZ = FN_ENABLED
            Else
                strhasZ = "DISABLED"
            End If
            Dim strhasM As String
            If apLayer.HasM = ESRI.PRIREFEN.ApFramework.ApLayer.ApHas.Yes Then
                strhasM = FN_ENABLED
            Else
                strhasM = "DISABLED"
            End If
            Dim strLayer As String
            If apLayer.TargetDataset <> "" Then
                strLayer = apLayer.TargetLocation & "\" & apLayer.TargetDataset
            Else
                strLayer = apLayer.TargetLocation
            End If

            Return CreateFeatureClassGP(strLayer, apLayer.Name, apLayer.ShapeType, exMessage, "", strhasZ, strhasM, spRef, False)

        Catch e As Exception
            exMessage = e.ToString
        End Try
    End Function
    '创建表
    Public Shared Function CreateTableGP(ByVal datapath As String, ByVal name As String, ByRef exMessage As String) As Boolean
        Try
            Dim pParamArr As IVariantArray = New VarArrayClass
            pParamArr.Add(datapath) '数据库
            pParamArr.Add(name)

            Dim pGP As IGeoProcessor = New GeoProcessor
            Dim pGPResult As IGeoProcessorResult
            pGPResult = pGP.Execute("CreateTable_management", pParamArr, Nothing)

            If (pGPResult.MaxSeverity < 2) Then
                Return True
            Else
                exMessage = ReturnGPMessages(pGPResult)
            End If

        Catch e As Exception
            exMessage = e.ToString
        End Try
    End Function
    '创建表
    Public Shared Function CreateTableGP(ByVal apLayer As ApLayer, ByRef exMessage As String) As ITable
        Try
            Dim pGPUtils As GPUtilities = New GPUtilities
            Dim pParamArr As IVariantArray = New VarArrayClass
            pParamArr.Add(apLayer.TargetLocation) '数据库
            pParamArr.Add(apLayer.Name)

            Dim pGP As IGeoProcessor = New GeoProcessor
            Dim pGPResult As IGeoProcessorResult
            pGPResult = pGP.Execute("CreateTable_management", pParamArr, Nothing)

            If (pGPResult.MaxSeverity < 2) Then
                exMessage = ""
            Else
                exMessage = ReturnGPMessages(pGPResult)
            End If
            Return CType(pGPUtils, IGPUtilities).OpenTableFromString(apLayer.TargetLocation & "\" & apLayer.Name)

        Catch e As Exception
            exMessage = e.ToString
        End Try
    End Function

End Class
