' Runs a regression-based flow estimate from an XML description of a site. The XML is read from
' the hashtable, a database of regression equations is loaded, and the first rural or urban
' scenario is selected. From that scenario the code computes discharges, error values, equivalent
' years and, when the scenario calls for them, prediction intervals. All results go back into the
' same hashtable under fixed keys for the caller to read. On failure the error is logged and
' copied into exMessage.
Imports ESRI.PRIREFEN.ApHydro

Partial Public Class ExtractParams

    ''' <summary>
    ''' htparams is both input and output: it must hold the XML under the key XMLSTRINGTAG. Returns
    ''' True on success, and also True when the failure happens only while computing prediction
    ''' intervals. Returns False otherwise.
    ''' </summary>
    Public Overloads Shared Function CalculateFlow( _
                    ByRef htparams As Hashtable, _
                        Optional ByRef XMLSTRINGTAG As String = "XMLSTRING", _
                        Optional ByRef exMessage As String = "", _
                        Optional ByRef bUrban As Boolean = False) As Boolean

        ' istate is 2 only while prediction intervals are computed, so the Catch can tell that
        ' failure apart and keep the results already gathered.
        Dim istate As Integer
        Dim nssp As libStreamstatsDB.nssProject
        Dim nssScenario As libStreamstatsDB.nssScenario
        Dim ep As ExtractParams
        Dim dFlows As Array
        Dim dErrors As Array
        Dim dErrorsPlus As Array

        Dim lEqYears As Array
        Dim bPredIntsExist As Boolean
        Dim sErrType As String
        Dim sErrTypePlus As String
        Dim dPredInts As Array
        Dim valid As Boolean
        Try
            istate = 0
            valid = True

            ep = New ExtractParams

            bPredIntsExist = True
            sErrType = "Standard Error"


            Dim sXml As String = ApConfig.HashtableGetString(htparams, XMLSTRINGTAG)

            Dim sNSS_WORK_Database As String = _
                ApFramework.ApConfigWork.apProgMgr.GetFunctionParam(ApConfig.ConfigNodeName, "WshParams", "NSSDBDataPath")
            ' A blank or whitespace-only setting falls back to StreamStatsDB.mdb. AppPath is
            ' joined without a separator, so it must already end with one.
            If Trim(sNSS_WORK_Database) = "" Then
                sNSS_WORK_Database = ApConfig.AppPath & "StreamStatsDB.mdb"
            End If

            nssp = New libStreamstatsDB.nssProject
            nssp.LoadNSSdatabase(sNSS_WORK_Database)
            nssp.UserMessage("SuppressMessages", , "NSS")

            nssp.XML = sXml

            Dim lExc As Exception
            Dim lExc2 As Exception
            If Not bUrban Then
                ' Only the first scenario is used. If reading it fails, the XML is retried once
                ' with every " _" replaced by " ". A second failure is rethrown to the outer
                ' Catch, which logs it and returns False.
                Try
                    nssScenario = nssp.RuralScenarios(0)
                Catch lExc
                    Try
                        sXml = Replace(sXml, " _", " ")
                        nssp.XML = sXml
                        nssScenario = nssp.RuralScenarios(0)
                    Catch lExc2
                        Throw
                    End Try
                End Try
            Else
                Try
                    nssScenario = nssp.UrbanScenarios(0)
                Catch lExc
                    Try
                        sXml = Replace(sXml, " _", " ")
                        nssp.XML = sXml
                        nssScenario = nssp.UrbanScenarios(0)
                    Catch lExc2
                        Throw
                    End Try
                End Try
            End If


            Dim lVars As atcUtility.atcCollection = nssScenario.AllDepVars

            dFlows = nssScenario.Discharges(lVars) 'Performs regression calculations
            lEqYears = nssScenario.EquivalentYears(lVars)
            dErrors = nssScenario.StdError(lVars)
            dErrorsPlus = nssScenario.StdErrorPlus
            Dim predictionError As Array = nssScenario.PredictionError(True, lVars)
            Dim estimationError As Array = nssScenario.EstimateError(True, lVars)
            ' The error source depends only on element 0 of each array. For example, if prediction
            ' error(0) is 0 and estimation error(0) is 12.5, the estimation errors are used. If
            ' both are 0, standard error stays.
            If predictionError(0) = 0 Then
                If estimationError(0) <> 0 Then
                    dErrors = estimationError
                    sErrType = "Estimation Error"
                End If
            Else
                dErrors = predictionError
                sErrType = "Prediction Error"
            End If

            ' When standard error is used and StdErrorPlus(0) is positive, the errors are
            ' asymmetric: dErrors is labelled negative and dErrorsPlus positive. Otherwise
            ' dErrorsPlus is cleared, so callers receive Nothing.
            If sErrType = "Standard Error" Then
                If Not dErrorsPlus Is Nothing AndAlso dErrorsPlus(0) > 0 Then
                    sErrType = "Negative Standard Error"
                    sErrTypePlus = "Positive Standard Error"
                Else
                    dErrorsPlus = Nothing
                End If
            End If

            istate = 2

            If nssScenario.UsePredInts Then
                dPredInts = nssScenario.PredInts(lVars)
            Else
                bPredIntsExist = False
            End If
            ' Resetting the stage means a failure while writing the results counts as a real
            ' failure.
            istate = 0

            ' dPredInts and sErrorTypePlus are stored even when never assigned, so their keys may
            ' hold Nothing.
            ApConfig.HashtableAddValue(htparams, "dFlows", dFlows, True)
            ApConfig.HashtableAddValue(htparams, "dErrors", dErrors, True)
            ApConfig.HashtableAddValue(htparams, "dErrorsPlus", dErrorsPlus, True)
            ApConfig.HashtableAddValue(htparams, "dEquivYears", lEqYears, True)
            ApConfig.HashtableAddValue(htparams, "dPredInts", dPredInts, True)
            ApConfig.HashtableAddValue(htparams, "sErrorType", sErrType, True)
            ApConfig.HashtableAddValue(htparams, "sErrorTypePlus", sErrTypePlus, True)
            ApConfig.HashtableAddValue(htparams, "bPredIntsExist", bPredIntsExist, True)


            Return valid

        Catch e As Exception
            ' Every result except dPredInts is kept, bPredIntsExist is set to False, and the call
            ' reports success.
            If istate = 2 Then
                bPredIntsExist = False
                ApConfig.HashtableAddValue(htparams, "dFlows", dFlows, True)
                ApConfig.HashtableAddValue(htparams, "dErrors", dErrors, True)
                ApConfig.HashtableAddValue(htparams, "dErrorsPlus", dErrorsPlus, True)
                ApConfig.HashtableAddValue(htparams, "dEquivYears", lEqYears, True)
                ApConfig.HashtableAddValue(htparams, "sErrorType", sErrType, True)
                ApConfig.HashtableAddValue(htparams, "sErrorTypePlus", sErrTypePlus, True)
                ApConfig.HashtableAddValue(htparams, "bPredIntsExist", bPredIntsExist, True)

                Return True
            Else
                ' Assigning the function name sets the return value to False, which is returned
                ' after Finally runs.
                CalculateFlow = False
                ApConfig.Write2Log("Calculate Flow: " & e.Message)
                exMessage = "CalculateFlows: " + e.Message
            End If
        Finally
            ' Runs on every path: the project is cleared, its database connection is closed if it
            ' exists, and a garbage collection is forced.
            If Not nssScenario Is Nothing Then
                nssScenario = Nothing
            End If
            If Not nssp Is Nothing Then
                nssp.Clear()
                If Not nssp.DB.DB Is Nothing Then
                    nssp.DB.DB.Close()
                End If
                nssp = Nothing
            End If
            If Not ep Is Nothing Then
                ep = Nothing
            End If
            GC.Collect()
        End Try
    End Function

End Class
