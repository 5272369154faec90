Option Explicit On

Imports Microsoft.VisualBasic.DateInterval
Imports Microsoft.VisualBasic.CallType
Imports Microsoft.VisualBasic.CompareMethod
Imports System.Threading
Imports Phidgets

Public Class Phidget
    Implements IDisposable

    ''' <summary>
    ''' Each instance drives its own InterfaceKit, created along with the object.
    ''' </summary>
    Dim PHRelay As New Phidgets.InterfaceKit
#Region "Class Variables"
    Friend MainClassObj As Object

#End Region

#Region "Initialization and Destruction"
    Public Sub New(ByVal iParentObj As Object)
        Try
            ' The parent must itself expose MainClassObj, such as a Bundler, rather than being the
            ' host object.
            MainClassObj = iParentObj.MainClassObj
            MainClassObj.LogItMsg(3, "New Phidget Class Created")
            MainClassObj.SetKeepThreadAlive(True, "PhidgetThread")
        Catch ex As Exception
            MainClassObj.LogItMsg(1, "10-0003", ex)
        End Try
    End Sub
#End Region

#Region "Main Access functions"


    ''' <summary>
    ''' Returns "OK" for a handled command, the Phidget error message on a board failure, and "" for
    ''' an unknown command. Other exceptions, such as a bad number or a missing parameter, reach the
    ''' caller.
    ''' </summary>
    Public Function ProcessCmd(ByVal Cmd As String, ByVal Params() As DataRow) As String
        ProcessCmd = ""
        Try
            Select Case Cmd.ToUpper
                Case "OPEN"
                    PHRelay.open(CInt(Params(0)("VarChar")))
                    Return "OK"

                Case "OUTPUT"
                    ' Only "true" in any letter case switches the output on. Any other text, "1"
                    ' included, switches it off.
                    If Params(1)("VarChar").ToUpper = "TRUE" Then
                        PHRelay.outputs.Item(CInt(Params(0)("VarChar"))) = True

                    Else
                        PHRelay.outputs.Item(CInt(Params(0)("VarChar"))) = False

                    End If
                    Return "OK"
                Case "PAUSE"
                    ' The value is in milliseconds and blocks this thread, so "500" waits half a
                    ' second.
                    Thread.Sleep(CInt(Params(0)("VarChar")))
                    Return "OK"
                Case "CLOSE"
                    PHRelay.close()
                    Return "OK"
            End Select
        Catch ex As Phidgets.PhidgetException
            Return ex.Message
        End Try
    End Function


#End Region

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        On Error Resume Next 'There were problems with disposed objects, since I'm not sure whats up, I figured the cheap way out was to ignore disposal.
        If Not Me.disposedValue Then
            If disposing Then
                PHRelay.close()

            End If
        End If
        Me.disposedValue = True
    End Sub

    ' Visual Basic added this code to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region
End Class
