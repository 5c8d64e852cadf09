''' <summary>
''' Written for the build (the project's own classes were missing): the study area's roads as the panel hands
''' them to frmNewAttributesGroup (which reads none of their members), and one road treatment of
''' GLRoadTreatments, found by its name.
''' </summary>
Public Class GLRoads
End Class

Public Class GLRoadTreatment
    Public TreatmentName As String
End Class
