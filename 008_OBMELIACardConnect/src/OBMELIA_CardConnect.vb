' Wraps a card pad from the CCPanPad library behind one string-command entry point, ProcessCmd,
' which a caller drives with a command name, an identifier and a table of parameter rows. The
' commands depend on state kept between calls. LOADINIFILE fills the settings table, CONNECT needs
' those settings to build the pad object, and every other command answers "Error" until a pad
' exists. Each command writes its answer to one shared result field, which ProcessCmd returns;
' successful reads put a reply tag and Chr(7) before the pad's data. Dispose disconnects any pad
' still held.
Imports CCPanPad
Imports System.Threading


Public Class OBMELIA_CardConnect
    Implements IDisposable
    ''' <summary>
    ''' Held as Object, so LogItMsg and LogitMsg are bound at run time, and a host object without a
    ''' matching LogItMsg(Integer, String, Exception) member throws only when an error is logged.
    ''' </summary>
    Friend MainClassObj As Object
    ''' <summary>
    ''' Settings table filled by LOADINIFILE and read only by CONNECT. A LOADINIFILE whose loader
    ''' returns Nothing overwrites an earlier good table, so a later CONNECT answers "Error". A
    ''' LOADINIFILE that throws keeps the earlier table.
    ''' </summary>
    Private PadSettings As Hashtable
    ''' <summary>
    ''' Pad handle created by CONNECT and used by every other command. While it is Nothing, those
    ''' commands answer "Error" without touching the pad.
    ''' </summary>
    Private Ingenico As IngenicoBase
    ''' <summary>
    '''  ResultMsg  plus any delimed params to pass back to VI CC caller
    '''  Contains  one of "OK" or "Error" or Error Msg text
    ''' </summary>
    Private CmdResultMsg As String = Nothing

    ''' <summary>
    ''' Only stores the host object and logs creation. No pad work happens here, so LOADINIFILE and
    ''' CONNECT must still be sent before any pad command.
    ''' </summary>
    Public Sub New(iMainClassObj As Object)
        Try
            MainClassObj = iMainClassObj
            MainClassObj.LogitMsg(3, "New VIC_CardConnect Class Created")
        Catch ex As Exception
            MainClassObj.LogItMsg(1, "13-0001", ex)
        End Try
    End Sub

    ''' <param name="Cmd"></param>
    '''<param name="CmdIdentifier"></param>
    '''  In Use Cmd Identifiers
    '''   10 -- Basic Sale of with Amt
    '''   20 -- Basic User Info pasacrd sale
    ''' <param name="ParamsTable"></param>
    ''' <remarks> ParamsTable can contain one or more rows
    '''  varIdentifier::=cmdnumber which could be user choice
    '''  VarName      ::= name of variable
    '''  VarChar      ::= value in char format
    '''  pOrder       ::= (optional) sequence for multiple values of a variable   
    '''
    ''' </remarks>
    Public Function ProcessCmd(Cmd As String, CmdIdentifier As Integer, ParamsTable As DataTable) As String
        Try
            ' Parameters are positional: only rows whose Identifier equals CmdIdentifier are kept,
            ' sorted by pOrder, so Params(0), Params(1)… follow pOrder. A missing row throws inside the
            ' command's Try and the command returns "Error".
            Dim Params As New DataView(ParamsTable, "Identifier = " & CmdIdentifier, "pOrder ASC", DataViewRowState.CurrentRows)
            ' Matching ignores case, so "connect" and "Connect" both reach the CONNECT branch. A
            ' Nothing Cmd throws here and is answered by the outer handler with "Error".
            Select Case Cmd.ToUpper
                Case "LOADINIFILE"
                    '  Uses Params varname ("ConfigFile") and varchar (FileName)
                    Try
                        ' The file name is the first kept row's VarChar, passed through
                        ' MainModule.ReplaceEnviromentVars before loading.
                        PadSettings = CCPanPad.CCPanPad.loadIniFile(MainModule.ReplaceEnviromentVars(Params(0)("VarChar")))
                        If IsNothing(PadSettings) Then
                            CmdResultMsg = "Error"
                        Else
                            CmdResultMsg = "OK"
                        End If
                    Catch ex As Exception
                        MainClassObj.LogItMsg(1, "13-0002", ex)
                        CmdResultMsg = "Error"
                    End Try
                Case "CONNECT"
                    Try
                        ' CONNECT needs a prior successful LOADINIFILE. A pad from a previous
                        ' connect is disconnected first and not kept.
                        If Not IsNothing(Ingenico) Then Ingenico.disconnect()
                        ' The field is cleared before connecting, so a connect that throws leaves
                        ' no pad behind. Later pad commands then answer "Error" instead of
                        ' reaching the old, disconnected pad.
                        Ingenico = Nothing
                        If Not IsNothing(PadSettings) Then
                            ' Without loaded settings no connect is tried, and the Nothing check
                            ' below turns that into "Error".
                            Ingenico = CCPanPad.CCPanPad.connectIngenico(PadSettings)
                        End If
                        If IsNothing(Ingenico) Then
                            CmdResultMsg = "Error"
                        Else
                            CmdResultMsg = "OK"
                        End If
                    Catch ex As Exception
                        MainClassObj.LogItMsg(1, "13-0003", ex)
                        CmdResultMsg = "Error"
                    End Try
                Case "INITIALIZE"
                    Try
                        If Not IsNothing(Ingenico) Then
                            ' The reply depends only on the Boolean from initialize: True gives
                            ' "OK" and False gives "Error".
                            If Ingenico.initialize Then
                                CmdResultMsg = "OK"
                            Else
                                CmdResultMsg = "Error"
                            End If
                        Else
                            CmdResultMsg = "Error"
                        End If
                    Catch ex As Exception
                        MainClassObj.LogItMsg(1, "13-00042", ex)
                        CmdResultMsg = "Error"
                    End Try
                Case "ISDISABLED"
                    Try
                        If Not IsNothing(Ingenico) Then
                            ' The answer can take three values: "true" or "false" from the pad, or
                            ' "Error" when there is no pad or the call throws. Callers must tell
                            ' "false" apart from "Error".
                            If Ingenico.isDisabled Then
                                CmdResultMsg = "true"
                            Else
                                CmdResultMsg = "false"
                            End If
                        Else
                            CmdResultMsg = "Error"
                        End If
                    Catch ex As Exception
                        MainClassObj.LogItMsg(1, "13-0005", ex)
                        CmdResultMsg = "Error"
                    End Try
                Case "PING"
                    Try
                        If Not IsNothing(Ingenico) Then
                            ' Uses the same three-way answer as ISDISABLED: "true", "false" or
                            ' "Error".
                            If Ingenico.ping Then
                                CmdResultMsg = "true"
                            Else
                                CmdResultMsg = "false"
                            End If
                        Else
                            CmdResultMsg = "Error"
                        End If
                    Catch ex As Exception
                        MainClassObj.LogItMsg(1, "13-0006", ex)
                        CmdResultMsg = "Error"
                    End Try
                Case "GETTRACK"
                    Try
                        If Not IsNothing(Ingenico) Then
                            ' Chr(7) separates the reply tag from the pad's payload, so callers
                            ' split on it. Params(1) must convert with CBool, for example "True",
                            ' "False" or a number.
                            CmdResultMsg = "GetTrack" & Chr(7) & Ingenico.getTrack(Params(0)("VarChar"), CBool(Params(1)("VarChar")))
                        Else
                            CmdResultMsg = "Error"
                        End If
                    Catch ex As Exception
                        MainClassObj.LogItMsg(1, "13-0007", ex)
                        CmdResultMsg = "Error"
                    End Try
                Case "GETEMV"
                    Try
                        If Not IsNothing(Ingenico) Then
                            ' The second row goes through CBool and then CInt, so in VB "True"
                            ' becomes -1, "False" becomes 0, and any nonzero number such as "5"
                            ' also becomes -1 before getEMV receives it.
                            CmdResultMsg = "GetEmv" & Chr(7) & Ingenico.getEMV(Params(0)("VarChar"), CInt(CBool(Params(1)("VarChar"))))
                        Else
                            CmdResultMsg = "Error"
                        End If
                    Catch ex As Exception
                        MainClassObj.LogItMsg(1, "13-0008", ex)
                        CmdResultMsg = "Error"
                    End Try
                Case "GETPIN"
                    Try
                        If Not IsNothing(Ingenico) Then
                            CmdResultMsg = "GetPin" & Chr(7) & Ingenico.getPin(Params(0)("VarChar"), Params(1)("VarChar"))
                        Else
                            CmdResultMsg = "Error"
                        End If
                    Catch ex As Exception
                        MainClassObj.LogItMsg(1, "13-0009", ex)
                        CmdResultMsg = "Error"
                    End Try
                Case "GETSIGNATURE"
                    Try
                        If Not IsNothing(Ingenico) Then
                            ' The reply tag here is all upper case ("GETSIGNATURE"), unlike the
                            ' mixed-case tags of the other reads. Callers matching on the tag must
                            ' use this exact spelling.
                            CmdResultMsg = "GETSIGNATURE" & Chr(7) & Ingenico.getSignature(
                                    Params(0)("VarChar"),
                                    Params(1)("VarChar"))
                        Else
                            CmdResultMsg = "Error"
                        End If
                    Catch ex As Exception
                        MainClassObj.LogItMsg(1, "13-0009", ex)
                        CmdResultMsg = "Error"
                    End Try
                Case "GETTOKEN"
                    Try
                        Dim CardData As String = Nothing

                        If Not IsNothing(Ingenico) Then
                            ' GETTOKEN rows: Params(0) picks the follow-up read, Params(1) is MANUAL or
                            ' AMT, Params(2) and Params(3) feed getTrack, and Params(4) and Params(5) feed the
                            ' follow-up. Any other Params(1) leaves CardData as Nothing, so the result
                            ' is "Error".
                            Select Case Params(1)("VarChar").ToUpper
                                Case "MANUAL"
                                    ' MANUAL converts Params(3) to Boolean, while AMT converts it to
                                    ' Integer, e.g. "1250" is passed as 1250. Text that does not
                                    ' convert throws and gives "Error".
                                    CardData = Ingenico.getTrack(Params(2)("VarChar"), CBool(Params(3)("VarChar")))
                                Case "AMT"
                                    CardData = Ingenico.getTrack(Params(2)("VarChar"), CInt(Params(3)("VarChar")))
                            End Select
                            ' CardData stays Nothing when Params(1) is neither MANUAL nor AMT, and
                            ' also when getTrack itself returns Nothing. Both cases skip
                            ' tokenizing.
                            If Not IsNothing(CardData) Then
                                Dim rv As String
                                Select Case Params(0)("VarChar").ToUpper
                                    Case "GETTRACK"
                                        ' Only this branch tokenizes the card read itself.
                                        rv = Ingenico.getToken(CardData)
                                        ' The reply is accepted only if it contains "&DATA=" in
                                        ' any case, since ToUpper runs first. For example,
                                        ' "...&data=abc" passes. If getToken returns Nothing,
                                        ' ToUpper throws and the catch below answers "Error".
                                        If rv.ToUpper Like "*&DATA=*" Then
                                            ' A tab separates the token reply from the raw track
                                            ' data, which follows "GetTrack=", so this reply holds
                                            ' two fields after Chr(7).
                                            CmdResultMsg = "GetToken" & Chr(7) & rv & vbTab & "GetTrack=" & CardData
                                        Else
                                            CmdResultMsg = "Error"
                                        End If
                                    Case "GETEMV"
                                        ' CardData is not passed to getEMV here. The track read
                                        ' only has to succeed first. Params(5) must convert with
                                        ' CInt, so "30" is passed as 30.
                                        rv = Ingenico.getToken(Ingenico.getEMV(
                                                CStr(Params(4)("VarChar")),
                                                 CInt(Params(5)("VarChar"))))
                                        If rv.ToUpper Like "*&DATA=*" Then
                                            CmdResultMsg = "GetToken" & Chr(7) & rv
                                        Else
                                            CmdResultMsg = "Error"
                                        End If
                                    Case "GETPIN"
                                        ' Unlike the GETTRACK and GETEMV follow-ups, PIN and
                                        ' signature replies are returned without the "&DATA="
                                        ' check, so whatever getToken returns goes back after the
                                        ' tag.
                                        CmdResultMsg = "GetToken" & Chr(7) & Ingenico.getToken(Ingenico.getPin(Params(4)("VarChar"), CardData))
                                    Case "GETSIGNATURE"
                                        CmdResultMsg = "GetToken" & Chr(7) & Ingenico.getToken(Ingenico.getSignature(Params(4)("VarChar"), CardData))
                                    Case Else
                                        CmdResultMsg = "Error"
                                End Select
                            Else
                                CmdResultMsg = "Error"

                            End If


                        Else
                            CmdResultMsg = "Error"

                        End If
                    Catch ex As Exception
                        MainClassObj.LogItMsg(1, "13-0010", ex)
                        CmdResultMsg = "Error"

                    End Try
                Case "GETCONNECTIONID"
                    Try
                        If Not IsNothing(Ingenico) Then
                            ' Reads a property-style member with no arguments and tags the value
                            ' with "GetConnectionID".
                            CmdResultMsg = "GetConnectionID" & Chr(7) & Ingenico.getConnectionID
                        Else
                            CmdResultMsg = "Error"

                        End If
                    Catch ex As Exception
                        MainClassObj.LogItMsg(1, "13-0011", ex)
                        CmdResultMsg = "Error"
                    End Try

                Case "SENDPROMPT"
                    Try
                        If Not IsNothing(Ingenico) Then
                            Ingenico.sendPrompt(Params(0)("VarChar"))
                            ' The pause row is optional. Only a second kept row triggers it.
                            If Params.Count > 1 Then
                                ' VarChar is converted implicitly to Integer milliseconds. For
                                ' example, "2000" blocks the calling thread for two seconds before
                                ' "OK" is returned.
                                Thread.Sleep(Params(1)("VarChar"))
                            End If
                            CmdResultMsg = "OK"
                        Else
                            CmdResultMsg = "Error"
                        End If
                    Catch ex As Exception
                        MainClassObj.LogItMsg(1, "13-0012", ex)
                        CmdResultMsg = "Error"

                    End Try
                Case "DISCONNECT"
                    Try
                        If Not IsNothing(Ingenico) Then
                            ' The pad field is kept after disconnecting. A later CONNECT calls
                            ' disconnect on it again before replacing it, and Dispose does the
                            ' same if no CONNECT follows.
                            Ingenico.disconnect()
                            CmdResultMsg = "OK"
                        Else
                            CmdResultMsg = "Error"
                        End If

                    Catch ex As Exception
                        MainClassObj.LogItMsg(1, "13-0013", ex)
                        CmdResultMsg = "Error"
                    End Try
                Case "CANCEL"
                    Try
                        If Not IsNothing(Ingenico) Then
                            ' Only reports that cancel returned without throwing. No result from
                            ' the pad is checked.
                            Ingenico.cancel()
                            CmdResultMsg = "OK"
                        Else
                            CmdResultMsg = "Error"
                        End If

                    Catch ex As Exception
                        MainClassObj.LogItMsg(1, "13-0014", ex)
                        CmdResultMsg = "Error"
                    End Try
                Case "GETINPUT"
                    Try
                        If Not IsNothing(Ingenico) Then
                            ' The reply tag comes from the caller in Params(2). Only CCPanPadException
                            ' is caught here; any other exception goes to the outer handler, which
                            ' logs 13-0018 and still returns "Error".
                            CmdResultMsg = Params(2)("VarChar") & Chr(7) & Ingenico.getInput(Params(0)("VarChar"), Params(1)("VarChar"))
                        Else
                            CmdResultMsg = "Error"

                        End If
                    Catch ex As CCPanPadException
                        MainClassObj.LogItMsg(1, "13-0019", ex)
                        CmdResultMsg = "Error"

                    End Try
                Case "GETPANPADVERSION"
                    Try
                        If Not IsNothing(Ingenico) Then
                            ' Tags the version value with "GetPanPadVersion". Any exception here
                            ' is logged as 13-0015 and answered with "Error".
                            CmdResultMsg = "GetPanPadVersion" & Chr(7) & Ingenico.getPanPadVersion
                        Else
                            CmdResultMsg = "Error"

                        End If
                    Catch ex As Exception
                        MainClassObj.LogItMsg(1, "13-0015", ex)
                        CmdResultMsg = "Error"

                    End Try
                Case "SETDEFAULTPROMPT"
                    Try
                        If Not IsNothing(Ingenico) Then
                            ' Sends the first kept row's VarChar as the default prompt and answers
                            ' "OK" once the call returns.
                            Ingenico.setDefaultPrompt(Params(0)("VarChar"))
                            CmdResultMsg = "OK"
                        Else
                            CmdResultMsg = "Error"

                        End If
                    Catch ex As Exception
                        MainClassObj.LogItMsg(1, "13-0016", ex)
                        CmdResultMsg = "Error"

                    End Try
                Case "GETCONFIRMATION"
                    Try
                        If Not IsNothing(Ingenico) Then
                            ' Params(0) is passed to getConfirmation as it stands, and the Boolean
                            ' it returns becomes "true" or "false".
                            If Ingenico.getConfirmation(Params(0)("VarChar")) Then
                                CmdResultMsg = "true"
                            Else
                                CmdResultMsg = "false"
                            End If
                        Else
                            CmdResultMsg = "Error"
                        End If
                    Catch ex As Exception
                        MainClassObj.LogItMsg(1, "13-0017", ex)
                        CmdResultMsg = "Error"

                    End Try

            End Select
            ' CmdResultMsg is a field that no call resets. A Cmd that matches no Case returns
            ' whatever the previous call left, or Nothing on the first call.
            Return CmdResultMsg
        Catch ex As Exception
            ' Reached by failures outside the per-command handlers. Examples are a ParamsTable
            ' without Identifier or pOrder columns, which makes the DataView filter or sort throw,
            ' a Nothing Cmd, and non-CCPanPad exceptions from GETINPUT.
            MainClassObj.LogItMsg(1, "13-0018", ex)
            CmdResultMsg = "Error"
            Return CmdResultMsg
        End Try
    End Function


#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' The flag makes repeat Dispose calls do nothing, so the pad is disconnected at most once
        ' through this path.
        If Not Me.disposedValue Then
            ' Disconnect runs only on an explicit Dispose (disposing True). A call with False just
            ' marks the object disposed.
            If disposing Then
                If Not IsNothing(Ingenico) Then
                    Ingenico.disconnect()
                End If
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        ' Tells the garbage collector that cleanup has already run for this object, so no
        ' finalizer needs to run for it.
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class
