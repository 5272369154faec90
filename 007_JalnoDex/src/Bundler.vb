' Takes a bundle group name and its data set, stores the name in the shared
' PhidgetModule.BundleGrp field, and hands the set to a new CmdsClass to run. Errors are logged
' through the parent object and never rethrown.
Imports System.Data


Public Class Bundler
    Implements IDisposable

#Region "Class Variables"
    Public MainClassObj As Object
    Dim BundleDataSet As DataSet
#End Region
#Region "Initialization and Destruction"
    Public Sub New(ByVal iParentObj As Object)
        Try
            MainClassObj = iParentObj
            MainClassObj.LogItMsg(3, "New UDPSender Class Created")

        Catch ex As Exception
            MainClassObj.LogItMsg(1, "10-0001", ex)
        End Try
    End Sub
#End Region

    Public Sub ProcessCmds(ByVal iBundleGrp As String, ByVal iThreadName As String, ByVal iBundleDataSet As DataSet)
        Try
            MainClassObj.LogItMsg(3, "UDP Sender, ProcessCmds for bundle:" & iBundleGrp)

            ' Written before the commands run, so code that reads the module field sees this
            ' group. Because it is module-level, every Bundler shares it.
            PhidgetModule.BundleGrp = iBundleGrp
            Dim ThisCmds = New CmdsClass(MainClassObj)
            ' A fresh CmdsClass is made on each call, so no command state carries over between
            ' bundles.
            ThisCmds.ProcessCmds("", iBundleGrp, True, iBundleDataSet)
        Catch ex As Exception
            MainClassObj.LogItMsg(1, "10-0002", ex)
        End Try
    End Sub

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        On Error Resume Next
        If Not Me.disposedValue Then
            If disposing Then
            End If
        End If
        ' Set on every call, so calling Dispose more than once is harmless.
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
