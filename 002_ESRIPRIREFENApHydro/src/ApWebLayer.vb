''' <summary>
''' Holds one layer's settings (name, filter, index, key field and values, free-form extra
''' parameters and nested layer and field collections) and converts them to and from an XML element
''' by reflection. ToXMLNode writes each public property with a simple value as an attribute on an
''' element named after the runtime type, and hands nested collections the new element as their
''' parent. LoadXMLNode reverses this by setting writable properties from matching attributes and
''' loading a child ApWebLayers element into Layers. The ExtraParams string is parsed on demand by
''' GetExtraParamsVals, GetExtraParams, GetExtraParam and GetExcludedFields into key/value pairs.
''' </summary>
<Serializable()> Public Class ApWebLayer
    Private mLayerName As String, mFilter As String, mLayerIndex As Integer, mKeyField As String, mKeyValues As String, mExtraParams As String
    Private mLayers As ApWebLayers
    ''' <summary>
    ''' These defaults are real values, not blanks: TagName and Name return the literal words until
    ''' something sets them to empty or Nothing.
    ''' </summary>
    Private mTagName As String = "TagName", mName As String = "Name", mRecordsetXML As String = ""
    ''' <summary>
    ''' Layers and ApWebLayers are separate fields. ToXMLNode writes whichever is set, but
    ''' LoadXMLNode fills only Layers from a child ApWebLayers element.
    ''' </summary>
    Private mApWebFields As ApWebFields, mApWebLayers As ApWebLayers

    Private mOIDField As String = "OID", mShpField As String = "Shape"
    Public Property OIDField As String
        Get
            Return mOIDField
        End Get
        Set(value As String)
            mOIDField = value
        End Set
    End Property

    Public Property SHPField As String
        Get
            Return mShpField
        End Get
        Set(value As String)
            mShpField = value
        End Set
    End Property

    Public Property ApWebLayers As ApWebLayers
        Get
            Return mApWebLayers
        End Get
        Set(value As ApWebLayers)
            mApWebLayers = value
        End Set
    End Property


    Public Property ApWebFields As ApWebFields
        Get
            Return mApWebFields
        End Get
        Set(value As ApWebFields)
            mApWebFields = value
        End Set
    End Property

    Public Property RecordSetXML As String
        Get
            Return mRecordsetXML
        End Get
        Set(value As String)
            mRecordsetXML = value
        End Set
    End Property


    Public Property TagName As String
        Get
            ' In VB, Nothing compares equal to "", so setting Nothing or "" makes the getter copy
            ' LayerName into the field permanently. A later LayerName change is then no longer
            ' picked up.
            If mTagName = "" Then
                mTagName = mLayerName
            End If
            Return mTagName
        End Get
        Set(value As String)
            mTagName = value
        End Set
    End Property


    Public Property Name As String
        Get
            ' Same fallback as TagName: an empty or Nothing Name is replaced by LayerName on first
            ' read and kept from then on.
            If mName = "" Then
                mName = mLayerName
            End If
            Return mName
        End Get
        Set(value As String)
            mName = value
        End Set
    End Property

    Public Property ExtraParams As String
        Get
            Return mExtraParams
        End Get
        Set(ByVal value As String)
            mExtraParams = value
        End Set
    End Property

    Public Property LayerName As String
        Get
            Return mLayerName
        End Get
        Set(ByVal value As String)
            mLayerName = value
        End Set
    End Property

    Public Property Filter As String
        Get
            Return mFilter
        End Get
        Set(ByVal value As String)
            mFilter = value
        End Set
    End Property


    Public Property LayerIndex As Integer
        Get
            Return mLayerIndex
        End Get
        Set(ByVal value As Integer)
            mLayerIndex = value
        End Set
    End Property

    Public Property KeyField As String
        Get
            Return mKeyField
        End Get
        Set(ByVal value As String)
            mKeyField = value
        End Set
    End Property

    Public Property Layers() As ApWebLayers
        Get
            Return mLayers
        End Get
        Set(ByVal value As ApWebLayers)
            mLayers = value
        End Set
    End Property

    Public Property KeyValues As String
        Get
            Return mKeyValues
        End Get
        Set(ByVal value As String)
            mKeyValues = value
        End Set
    End Property

    ''' <summary>
    ''' Exceptions are swallowed at every level, so a member that fails to read is left out and the
    ''' rest are still written. If pNodeParent is Nothing and pXMLDoc already has a root element,
    ''' the append fails and the element is returned unattached.
    ''' </summary>
    Public Function ToXMLNode(ByRef pXMLDoc As System.Xml.XmlDocument, ByVal pNodeParent As System.Xml.XmlNode) As System.Xml.XmlNode
        Dim pXMLNode As System.Xml.XmlNode = Nothing, pXMLChildNode As System.Xml.XmlNode = Nothing
        Dim pEle As System.Xml.XmlElement, pXmlAttr As System.Xml.XmlAttribute
        Dim oLayerType As Type, pMemberInfo As Reflection.MemberInfo, sPropName As String
        Dim sMemberType As String
        Dim sVal As String = "", oVal As Object = Nothing


        Try
            pEle = pXMLDoc.CreateElement(Me.GetType().Name)
            Try
                ' GetMembers returns only public members, and not in any set order, so attribute
                ' order is not fixed. Private fields such as mFilter are reached only through
                ' their properties.
                Dim pMembers() As Reflection.MemberInfo = Me.GetType().GetMembers()
                oLayerType = Me.GetType
                For Each pMemberInfo In pMembers
                    sPropName = pMemberInfo.Name
                    sMemberType = pMemberInfo.MemberType.ToString
                    If pMemberInfo.MemberType = Reflection.MemberTypes.Property Or pMemberInfo.MemberType = Reflection.MemberTypes.Field Then
                        Try
                            If pMemberInfo.MemberType = Reflection.MemberTypes.Property Then
                                oVal = Me.GetType().GetProperty(sPropName).GetValue(Me, Nothing)
                            ElseIf pMemberInfo.MemberType = Reflection.MemberTypes.Field Then
                                oVal = Me.GetType().GetField(sPropName).GetValue(Me)
                            End If
                            ' For strings and numbers, sVal becomes their text (LayerIndex 3 gives
                            ' LayerIndex="3"). A property holding Nothing yields no attribute at
                            ' all. An empty string is still written as an empty attribute.
                            If Not IsTypeObject(oVal, sVal) Then

                                pXmlAttr = pXMLDoc.CreateAttribute(sPropName)
                                pXmlAttr.Value = sVal
                                pEle.Attributes.Append(pXmlAttr)
                            Else
                                If Not oVal Is Nothing Then
                                    ' Collection values land here because converting them to
                                    ' String throws inside IsTypeObject, which then reports them
                                    ' as objects. Both checks run, so an object of another type is
                                    ' skipped silently.
                                    If TypeOf (oVal) Is ApWebLayers Then
                                        Dim pApWebLayers As ApWebLayers = oVal
                                        pXMLChildNode = pEle
                                        pApWebLayers.ToXMLNode(pXMLDoc, pXMLChildNode)
                                    End If
                                    If TypeOf (oVal) Is ApWebFields Then
                                        Dim pApWebFields As ApWebFields = oVal
                                        pXMLChildNode = pEle
                                        pApWebFields.ToXMLNode(pXMLDoc, pXMLChildNode)
                                    End If
                                End If

                            End If
                        Catch ex As Exception

                        End Try
                    End If

                Next

            Catch ex As Exception

            End Try
            pXMLNode = pEle
            If Not pNodeParent Is Nothing Then
                pNodeParent.AppendChild(pXMLNode)
            Else
                pXMLDoc.AppendChild(pXMLNode)
            End If


        Catch ex As Exception

        End Try
        Return pXMLNode
    End Function

    ''' <summary>
    ''' Returns False and puts the value's text in s when o converts to String implicitly. It
    ''' returns True for a plain Object instance, for Nothing (GetType throws on it) and for any
    ''' value whose conversion throws, with s set to "" in the last two cases.
    ''' </summary>
    Public Shared Function IsTypeObject(ByVal o As Object, ByRef s As String) As Boolean
        Try
            If o.GetType().Name = "Object" Then
                Return True
            Else
                s = o
                Return False
            End If
        Catch ex As Exception
            s = ""
            Return True
        End Try
    End Function

    ''' <summary>
    ''' Returns False only when something outside the per-attribute handling throws, for example
    ''' when pNode is Nothing. A bad attribute value is skipped and the property keeps its current
    ''' value.
    ''' </summary>
    Public Function LoadXMLNode(ByVal pNode As System.Xml.XmlNode) As Boolean

        Dim pXmlAttr As System.Xml.XmlAttribute, pPropInfo As Reflection.PropertyInfo, oType As Type
        Dim pParams(0) As Object, vParams(0) As Integer
        Try
            oType = Me.GetType()
            For Each pXmlAttr In pNode.Attributes
                Try

                    ' Attributes are matched to public properties first, by exact name. Names with
                    ' no property fall through to a public field lookup below.
                    pPropInfo = Me.GetType().GetProperty(pXmlAttr.Name)
                    pParams(0) = pXmlAttr.Value
                    Dim pField As Reflection.FieldInfo
                    If Not pPropInfo Is Nothing Then
                        If Not pPropInfo.CanWrite Then
                            GoTo continueloop
                        End If
                        Try
                            ' Conversion is chosen by the type's simple name. For example,
                            ' LayerIndex="7" goes through CInt to 7, while "x" throws and is
                            ' ignored. Types not listed, including the collection types, are not
                            ' set from attributes.
                            Select Case pPropInfo.PropertyType.Name
                                Case "Object"
                                    oType.InvokeMember(pXmlAttr.Name, Reflection.BindingFlags.SetProperty, Nothing, Me, pParams)
                                Case "String"
                                    pPropInfo.SetValue(Me, pXmlAttr.Value, Nothing)
                                Case "Int32", "Int16", "Integer", "Int64"
                                    pPropInfo.SetValue(Me, CInt(pXmlAttr.Value), Nothing)
                                Case "Single"
                                    pPropInfo.SetValue(Me, CSng(pXmlAttr.Value), Nothing)
                                Case "Double", "Decimal"
                                    pPropInfo.SetValue(Me, CDbl(pXmlAttr.Value), Nothing)
                                Case "DateTime"
                                    pPropInfo.SetValue(Me, CDate(pXmlAttr.Value), Nothing)
                                Case "Boolean"
                                    pPropInfo.SetValue(Me, CBool(pXmlAttr.Value), Nothing)
                            End Select
                        Catch ex As Exception

                        End Try
                    Else

                        ' Mirrors the property branch for public fields, using the same type-name
                        ' switch.
                        pField = Me.GetType().GetField(pXmlAttr.Name)
                        If Not pField Is Nothing Then
                            Try
                                Select Case pField.FieldType.Name
                                    Case "Object"
                                        oType.InvokeMember(pXmlAttr.Name, Reflection.BindingFlags.SetField, Nothing, Me, pParams)
                                    Case "String"
                                        pField.SetValue(Me, pXmlAttr.Value)
                                    Case "Int32", "Int16", "Integer", "Int64"
                                        pField.SetValue(Me, CInt(pXmlAttr.Value))
                                    Case "Single"
                                        pField.SetValue(Me, CSng(pXmlAttr.Value))
                                    Case "Double", "Decimal"
                                        pField.SetValue(Me, CDbl(pXmlAttr.Value))
                                    Case "DateTime"
                                        pField.SetValue(Me, CDate(pXmlAttr.Value))
                                    Case "Boolean"
                                        pField.SetValue(Me, CBool(pXmlAttr.Value))
                                End Select
                            Catch ex As Exception

                            End Try
                        End If
                    End If
continueloop:
                Catch ex As Exception

                End Try
            Next
            ' Each child named ApWebLayers replaces Layers with a new collection before loading
            ' it, so the last such child wins. Layers is set even if that load fails.
            If pNode.HasChildNodes Then
                For Each pXmlNode As Xml.XmlNode In pNode.ChildNodes
                    If pXmlNode.Name = "ApWebLayers" Then
                        Dim pOptions As New ApWebLayers
                        Me.Layers = pOptions
                        pOptions.LoadXMLNode(pXmlNode)
                    End If

                Next
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function GetExtraParam(ByVal sKey As String) As String
        Dim vValue As String
        Try
            Dim pHash As Hashtable = GetExtraParams()
            ' A missing key yields Nothing, not "". The empty string is returned only when parsing
            ' throws.
            vValue = pHash.Item(sKey)
        Catch ex As Exception
            vValue = ""
        End Try
        Return vValue
    End Function

    Public Function GetExcludedFields() As String()
        Dim asVals As String()
        asVals = Nothing
        Try

            Dim pHash As Hashtable = GetExtraParams()
            If pHash.Count > 0 Then
                Dim fields As String = pHash.Item("ExcludedFields")
                ' Nothing compares equal to "" in VB, so a missing ExcludedFields key returns
                ' Nothing. Entries are not trimmed: "A, B" gives "A" and " B".
                If fields <> "" Then
                    asVals = fields.Split(",")
                End If
            End If


        Catch ex As Exception

        End Try
        Return asVals
    End Function

    ''' <summary>
    ''' Example: "ExcludedFields=A,B;Mode=x" gives two entries, ExcludedFields → "A,B" and Mode →
    ''' "x". Passing Nothing as a separator makes Trim throw, and an empty table is returned.
    ''' </summary>
    Public Function GetExtraParams(Optional ByVal ParamSep As String = ";", Optional KeyValSep As String = "=") As Hashtable
        Dim pHash As Hashtable = New Hashtable, asParamVals As String(), sVal As String, sKey As String
        Try

            If ParamSep.Trim = "" Then
                ParamSep = ";"
            End If
            If KeyValSep.Trim = "" Then
                KeyValSep = "="
            End If
            asParamVals = GetExtraParamsVals(ParamSep)
            If Not asParamVals Is Nothing Then
                Dim asTemp() As String
                For Each sParamVal As String In asParamVals
                    ' Only pieces with exactly one separator are kept. "flag", "a=b=c" and the
                    ' empty piece after a trailing ";" are dropped. Keys and values are not
                    ' trimmed, so " Mode" and "Mode" differ.
                    asTemp = sParamVal.Split(KeyValSep)
                    If asTemp.Length = 2 Then
                        sKey = asTemp(0)
                        sVal = asTemp(1)
                        Try
                            ' A repeated key makes Hashtable.Add throw. The exception is
                            ' swallowed, so the first occurrence wins.
                            pHash.Add(sKey, sVal)
                        Catch ex As Exception

                        End Try
                    End If
                Next
            End If

        Catch ex As Exception

        End Try
        Return pHash
    End Function


    Public Function GetExtraParamsVals(Optional ByVal sSep As String = ";") As String()
        Dim asVals As String()
        asVals = Nothing
        Try
            Dim sExtraParams As String = Me.ExtraParams
            ' Trim of Nothing gives "" in VB, so unset, empty and all-blank ExtraParams all return
            ' Nothing rather than an empty array.
            If Trim(sExtraParams) = "" Then
                Return Nothing
            End If
            If sSep = "" Then
                sSep = ";"
            End If

            ' The string separator is converted to a Char for Split, so only its first character
            ' acts as the delimiter.
            asVals = sExtraParams.Split(sSep)

        Catch ex As Exception
            asVals = Nothing
        End Try
        Return asVals
    End Function

End Class
