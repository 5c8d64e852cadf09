''' <summary>
''' Holds one data series' descriptive fields and turns them into query text. Location depends on
''' LocType. A point gives "GEOM:POINT(Longitude Latitude)", longitude first, and a box gives
''' "GEOM:BOX(XLL YLL XUR YUR)". A site code is prefixed with Vocabulary, or with ServCode when
''' Vocabulary is empty, unless the prefix is blank or SiteCode already contains a colon; any other
''' LocType yields "". Variable applies the same rule to VarCode, so ServCode "SVC", an empty
''' Vocabulary and VarCode "V1" give "SVC:V1". ReqsAuth never returns Nothing. DataItems.ItemExists
''' compares keys, ignoring case, against WMSURI &amp; "|" &amp; code.
''' </summary>
Public Class DataItem
    Public HYDROID As Integer
    Public Shared LocType_SiteCode As String = "SiteCode"
    Public Shared LocType_LatLongPoint As String = "LatLongPoint"
    Public Shared LocType_LatLongBox As String = "LatLongBox"

    Public ServCode As String
    Public SiteCode As String
    Public SiteName As String
    Public VarCode As String
    Public VarName As String
    Public StartDate As Date
    Public EndDate As Date
    Public ValueCount As String
    Public Latitude As String
    Public Longitude As String
    Public Vocabulary As String
    Public Concept As String
    Public VarUnits As String
    Public IsRegular As String
    Public Method As String
    Public QCLevelID As String
    Public SourceName As String
    Public ServType As String
    Public XLL As Double
    Public YLL As Double
    Public WaterMLURI As String  'identifies a particular web service (in terms of its server-specific name)
    Public WebSiteURI As String  'web site from which the web service was advertised

    Public WFSURI As String
    Public WMSURI As String
    Public DAccessURI As String

    Public LocType As String  '"SiteCode", "LatLongPoint", "LatLongBox"
    Public Ontology As String
    Public TimeUnits As String
    Public TimeStep As String
    Public DataType As String
    Public Medium As String
    Public MethodID As String
    Public QCLevel As String
    Public SourceID As String
    Public XUR As Double
    Public YUR As Double
    Public mReqsAuth As String
    Public Property ReqsAuth() As String
        Get
            If mReqsAuth Is Nothing Then
                mReqsAuth = ""
            End If
            ReqsAuth = mReqsAuth
        End Get
        Set(ByVal value As String)
            mReqsAuth = value
        End Set
    End Property
    Public ReadOnly Property Location() As String
        Get
            Dim txt As String = ""
            Select Case LocType
                Case LocType_LatLongPoint
                    txt = "GEOM:POINT(" & Longitude & " " & Latitude & ")"
                Case LocType_LatLongBox
                    txt = "GEOM:BOX(" & XLL & " " & YLL & " " & XUR & " " & YUR & ")"
                Case LocType_SiteCode
                    txt = IIf(Vocabulary = "", ServCode, Vocabulary)
                    If txt.Trim <> "" Then
                        If Not SiteCode.Contains(":") Then
                            txt = txt & ":" & SiteCode
                        Else
                            txt = SiteCode
                        End If
                    Else
                        txt = SiteCode
                    End If
            End Select
            Return txt
        End Get
    End Property

    Public ReadOnly Property Variable() As String
        Get
            Dim txt As String = IIf(Vocabulary = "", ServCode, Vocabulary)
            If txt <> "" Then
                If Not VarCode.Contains(":") Then
                    txt = txt & ":" & VarCode
                Else
                    txt = VarCode
                End If
            Else
                txt = VarCode
            End If
            Return txt
        End Get
    End Property
End Class

Public Class DataItems
    Inherits Hashtable

    Public Function ItemExists(ByVal sCode As String, ByVal sWMSURI As String) As Boolean
        Dim bExists As Boolean = False
        For Each sKey As Object In Me.Keys
            If CStr(sKey).ToUpper = (sWMSURI & "|" & sCode).ToUpper Then
                bExists = True
                Exit For
            End If
        Next
        Return bExists
    End Function
End Class
