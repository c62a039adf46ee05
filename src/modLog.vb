' Records user activity by calling a stored procedure through clsMUGPDACommXML. Each function
' builds a Collection of clsCommDBParam for location code, user name and activity code, numbered 1
' to 3, and the record and object variants append a fourth parameter, R_ID or O_ID. It then
' configures a new comm object with the endpoint URL and database connection settings and calls
' LogInsert, LogRecordInsert or LogObjectInsert with the parameter count. No state carries over
' between calls. A return of 0 means success; 1 means failure, with the comm object's LastError
' copied into sError or, for a runtime error, a message box shown.
Imports System.Math
Imports System.Windows.Forms
Imports MUGPDACommXML
Imports MUGPDAClass
Imports MUGPDARecordDB
Imports MUGPDAFingerVerifyResponse

Module modLog

    ''' <summary>
    ''' Logs an action that refers to no record or object.
    ''' </summary>
    Function LogAction(ByVal sCommURL As String, _
        ByVal sSQLServer As String, _
        ByVal sDSN As String, _
        ByVal sDBUserName As String, _
        ByVal sDBPassword As String, _
        ByVal sSite As String, _
        ByVal sUserName As String, _
        ByVal sLogAction As String, _
        ByRef sError As String) As Integer

        On Error GoTo ProcError

        Dim oParam As clsCommDBParam
        Dim cParams As Collection
        Dim oComm As clsMUGPDACommXML
        Dim iReturn As Integer

        ' The result stays 1 unless the procedure call returns 0.
        LogAction = 1

        cParams = New Collection

        ' The second argument is the parameter's position; the numbers follow the order of
        ' addition, and the trailing arguments are identical for every parameter in this module.
        oParam = New clsCommDBParam("LocationCode", 1, False, sSite, Nothing, False)
        cParams.Add(oParam)
        oParam = New clsCommDBParam("UserName", 2, False, sUserName, Nothing, False)
        cParams.Add(oParam)
        oParam = New clsCommDBParam("ActivityCode", 3, False, sLogAction, Nothing, False)
        cParams.Add(oParam)

        ' A fresh comm object per call, configured from the arguments, so no connection settings
        ' are kept between log calls.
        oComm = New clsMUGPDACommXML

        oComm.CommURL = sCommURL
        oComm.SQLServer = sSQLServer
        oComm.DSN = sDSN
        oComm.DBUserName = sDBUserName
        oComm.DBPassword = sDBPassword

        ' The count passed, 3, must equal the number of parameters in cParams; adding a parameter
        ' means changing both.
        iReturn = oComm.ExecuteProcedure("LogInsert", _
            False, _
            True, _
            3, _
            cParams)

        ' Any nonzero result counts as failure, and the comm object's own message is handed back
        ' unchanged.
        If iReturn <> 0 Then
            sError = oComm.LastError
            Exit Function
        End If

        LogAction = 0
        Exit Function

ProcError:
        ' This path shows the error to the user and leaves sError unassigned, so the caller
        ' receives 1 with whatever sError already held.
        MsgBox("modLog.LogAction: " & Err.Number & " - " & Err.Description)
        Exit Function

    End Function

    ''' <summary>
    ''' Same as LogAction, with the record identifier passed as a fourth parameter to a separate
    ''' procedure.
    ''' </summary>
    Function LogActionWithRecord(ByVal sCommURL As String, _
        ByVal sSQLServer As String, _
        ByVal sDSN As String, _
        ByVal sDBUserName As String, _
        ByVal sDBPassword As String, _
        ByVal sSite As String, _
        ByVal sUserName As String, _
        ByVal sLogAction As String, _
        ByVal sR_ID As String, _
        ByRef sError As String) As Integer

        On Error GoTo ProcError

        Dim oParam As clsCommDBParam
        Dim cParams As Collection
        Dim oComm As clsMUGPDACommXML
        Dim iReturn As Integer

        LogActionWithRecord = 1

        cParams = New Collection

        oParam = New clsCommDBParam("LocationCode", 1, False, sSite, Nothing, False)
        cParams.Add(oParam)
        oParam = New clsCommDBParam("UserName", 2, False, sUserName, Nothing, False)
        cParams.Add(oParam)
        oParam = New clsCommDBParam("ActivityCode", 3, False, sLogAction, Nothing, False)
        cParams.Add(oParam)
        ' R_ID takes position 4, after the three shared parameters, so the count given below is 4.
        oParam = New clsCommDBParam("R_ID", 4, False, sR_ID, Nothing, False)
        cParams.Add(oParam)

        oComm = New clsMUGPDACommXML

        oComm.CommURL = sCommURL
        oComm.SQLServer = sSQLServer
        oComm.DSN = sDSN
        oComm.DBUserName = sDBUserName
        oComm.DBPassword = sDBPassword

        ' The procedure name and the count of 4 go together with the four parameters built above.
        iReturn = oComm.ExecuteProcedure("LogRecordInsert", _
            False, _
            True, _
            4, _
            cParams)

        If iReturn <> 0 Then
            sError = oComm.LastError
            Exit Function
        End If

        LogActionWithRecord = 0
        Exit Function

ProcError:
        MsgBox("modLog.LogActionWithRecord: " & Err.Number & " - " & Err.Description)
        Exit Function

    End Function

    ''' <summary>
    ''' Same as LogActionWithRecord, but the fourth parameter is O_ID and the procedure is
    ''' LogObjectInsert.
    ''' </summary>
    Function LogActionWithObject(ByVal sCommURL As String, _
        ByVal sSQLServer As String, _
        ByVal sDSN As String, _
        ByVal sDBUserName As String, _
        ByVal sDBPassword As String, _
        ByVal sSite As String, _
        ByVal sUserName As String, _
        ByVal sLogAction As String, _
        ByVal sO_ID As String, _
        ByRef sError As String) As Integer

        On Error GoTo ProcError

        Dim oParam As clsCommDBParam
        Dim cParams As Collection
        Dim oComm As clsMUGPDACommXML
        Dim iReturn As Integer

        LogActionWithObject = 1

        cParams = New Collection

        oParam = New clsCommDBParam("LocationCode", 1, False, sSite, Nothing, False)
        cParams.Add(oParam)
        oParam = New clsCommDBParam("UserName", 2, False, sUserName, Nothing, False)
        cParams.Add(oParam)
        oParam = New clsCommDBParam("ActivityCode", 3, False, sLogAction, Nothing, False)
        cParams.Add(oParam)
        oParam = New clsCommDBParam("O_ID", 4, False, sO_ID, Nothing, False)
        cParams.Add(oParam)

        oComm = New clsMUGPDACommXML

        oComm.CommURL = sCommURL
        oComm.SQLServer = sSQLServer
        oComm.DSN = sDSN
        oComm.DBUserName = sDBUserName
        oComm.DBPassword = sDBPassword

        ' The count of 4 matches the four parameters in cParams.
        iReturn = oComm.ExecuteProcedure("LogObjectInsert", _
            False, _
            True, _
            4, _
            cParams)

        If iReturn <> 0 Then
            sError = oComm.LastError
            Exit Function
        End If

        LogActionWithObject = 0
        Exit Function

ProcError:
        ' As in the other log functions, a runtime error is shown in a message box and the result
        ' stays 1.
        MsgBox("modLog.LogActionWithObject: " & Err.Number & " - " & Err.Description)
        Exit Function

    End Function

End Module
