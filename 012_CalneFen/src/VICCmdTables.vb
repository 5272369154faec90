''' <summary>
''' Builds the command data exchanged with a Progress Open4GL AppServer: three DataTables (vicCmd,
''' Params, vicCmdJump) in one DataSet, each with a composite unique key, plus a TempTableMetaData
''' per table gathered into one ProDataSetMetaData. CreatevicTables must run before use. Until it
''' does, the metadata fields are Nothing and the dataset has no tables, so the Get properties,
''' which index Tables(0) to (2), throw. Those properties rely on the tables being added in the
''' order vicCmd, Params, vicCmdJump.
''' </summary>
Public Class VICCmdTables
    ''' <summary>
    ''' These empty tables are only placeholders. CreatevicTables replaces them with the named,
    ''' keyed tables it adds to the dataset.
    ''' </summary>
    Private vbvicCmdTable As New DataTable
    Private vbParamsTable As New DataTable
    Private vbvicCmdJumpTable As New DataTable

    ''' <summary>
    ''' Errors go through this delegate to MainModule.LogItMsgCallBack with code 1, so they follow
    ''' the same masking and level rules.
    ''' </summary>
    Private LogitMsg As New LogItMsgDel(AddressOf MainModule.LogItMsgCallBack)

    Private vbvicCmdsDataSet As New DataSet("Cmds")

    Private vbvicCmdTableKey As UniqueConstraint
    Private vbParamsTableKey As UniqueConstraint
    Private vbvicCmdJumpTableKey As UniqueConstraint


    Public vicCmdTableMetaData As Progress.Open4GL.Proxy.TempTableMetaData
    Public vicCmdJumpTableMetaData As Progress.Open4GL.Proxy.TempTableMetaData
    Public ParamsTableMetaData As Progress.Open4GL.Proxy.TempTableMetaData
    Public CmdsMetaData As Progress.Open4GL.Proxy.ProDataSetMetaData

    Public BlobTableMetaData As Progress.Open4GL.Proxy.TempTableMetaData

    ''' <summary>
    ''' A second call would add tables whose names are already in the dataset, which throws. The
    ''' exception is logged under "(0-0060)" and the dataset keeps its first tables.
    ''' </summary>
    Sub CreatevicTables()
        Try
            vbvicCmdTable = New DataTable("vicCmd")
            vbvicCmdTable.Columns.Add("Identifier", Type.GetType("System.Int32"))
            vbvicCmdTable.Columns.Add("SessionID", Type.GetType("System.String"))
            vbvicCmdTable.Columns.Add("SubSessionID", Type.GetType("System.String"))
            vbvicCmdTable.Columns.Add("cOrder", Type.GetType("System.Int32"))
            vbvicCmdTable.Columns.Add("CmdGroup", Type.GetType("System.String"))
            vbvicCmdTable.Columns.Add("CmdProcessed", Type.GetType("System.Boolean"))
            vbvicCmdTable.Columns.Add("Target", Type.GetType("System.String"))
            vbvicCmdTable.Columns.Add("Cmd", Type.GetType("System.String"))
            vbvicCmdTable.Columns.Add("CmdResultMsg", Type.GetType("System.String"))
            vbvicCmdTable.Columns.Add("UnloadTaget", Type.GetType("System.Boolean"))
            ' The key allows one vicCmd row per Identifier, SessionID and SubSessionID. cOrder and
            ' CmdGroup are not part of it, so a second row with the same three values raises a
            ' ConstraintException.
            vbvicCmdTableKey = New UniqueConstraint("A", New DataColumn() {vbvicCmdTable.Columns("Identifier"), vbvicCmdTable.Columns("SessionID"), vbvicCmdTable.Columns("SubSessionID")})
            vbvicCmdTable.Constraints.Add(vbvicCmdTableKey)

            vbParamsTable = New DataTable("Params")
            vbParamsTable.Columns.Add("Identifier", Type.GetType("System.Int32"))
            vbParamsTable.Columns.Add("SessionID", Type.GetType("System.String"))
            vbParamsTable.Columns.Add("SubSessionID", Type.GetType("System.String"))
            vbParamsTable.Columns.Add("pOrder", Type.GetType("System.Int32"))
            vbParamsTable.Columns.Add("VarChar", Type.GetType("System.String"))
            vbParamsTable.Columns.Add("VarInt", Type.GetType("System.Int32"))
            vbParamsTable.Columns.Add("VarDateTime", Type.GetType("System.DateTime"))
            vbParamsTable.Columns.Add("VarDec", Type.GetType("System.Decimal"))
            vbParamsTable.Columns.Add("VarBlob", Type.GetType("System.Byte[]"))
            vbParamsTable.Columns.Add("VarClob", Type.GetType("System.String"))
            ' The Params key adds pOrder, so one command identity can carry many parameters, each
            ' at a distinct position.
            vbParamsTableKey = New UniqueConstraint("A", New DataColumn() {vbParamsTable.Columns("Identifier"), vbParamsTable.Columns("SessionID"), vbParamsTable.Columns("SubSessionID"), vbParamsTable.Columns("pOrder")})
            vbParamsTable.Constraints.Add(vbParamsTableKey)

            vbvicCmdJumpTable = New DataTable("vicCmdJump")
            vbvicCmdJumpTable.Columns.Add("Identifier", Type.GetType("System.Int32"))
            vbvicCmdJumpTable.Columns.Add("SessionID", Type.GetType("System.String"))
            vbvicCmdJumpTable.Columns.Add("SubSessionID", Type.GetType("System.String"))
            vbvicCmdJumpTable.Columns.Add("jOrder", Type.GetType("System.Int32"))
            vbvicCmdJumpTable.Columns.Add("JumpCondition", Type.GetType("System.String"))
            vbvicCmdJumpTable.Columns.Add("JumpCondOperator", Type.GetType("System.String"))
            vbvicCmdJumpTable.Columns.Add("JumpToCmdGroup", Type.GetType("System.String"))
            ' Jump rows must be unique on the command identity together with JumpCondition and
            ' jOrder, so one condition can appear at several jOrder positions.
            vbvicCmdJumpTableKey = New UniqueConstraint("A", New DataColumn() {vbvicCmdJumpTable.Columns("Identifier"), vbvicCmdJumpTable.Columns("SessionID"), vbvicCmdJumpTable.Columns("SubSessionID"), vbvicCmdJumpTable.Columns("JumpCondition"), vbvicCmdJumpTable.Columns("jOrder")})
            vbvicCmdJumpTable.Constraints.Add(vbvicCmdJumpTableKey)

            vbvicCmdsDataSet.Tables.Add(vbvicCmdTable)
            vbvicCmdsDataSet.Tables.Add(vbParamsTable)
            vbvicCmdsDataSet.Tables.Add(vbvicCmdJumpTable)

            'DEFINE METADATA

            vicCmdTableMetaData = New Progress.Open4GL.Proxy.TempTableMetaData("vicCmd", Nothing, 10, False)
            ' The first argument of each call is the field position, 1 to 10, in the same order as
            ' the DataTable columns, and the constructor's count of 10 matches. CmdResultMsg gets
            ' the same type code as VarClob, while both DataTable columns are plain String.
            vicCmdTableMetaData.SetFieldMetaData(1, "Identifier", 0, 4, 0, 0)
            vicCmdTableMetaData.SetFieldMetaData(2, "SessionID", 0, 1, 1, 0)
            vicCmdTableMetaData.SetFieldMetaData(3, "SubSessionID", 0, 1, 1, 0)
            vicCmdTableMetaData.SetFieldMetaData(4, "cOrder", 0, 4, 2, 0)
            vicCmdTableMetaData.SetFieldMetaData(5, "CmdGroup", 0, 1, 3, 0)
            vicCmdTableMetaData.SetFieldMetaData(6, "CmdProcessed", 0, 3, 3, 0)
            vicCmdTableMetaData.SetFieldMetaData(7, "Target", 0, 1, 4, 0)
            vicCmdTableMetaData.SetFieldMetaData(8, "Cmd", 0, 1, 5, 0)
            vicCmdTableMetaData.SetFieldMetaData(9, "CmdResultMsg", 0, 19, 6, 0)
            vicCmdTableMetaData.SetFieldMetaData(10, "UnloadTaget", 0, 3, 7, 0)

            ' The field count of 10 matches the ten Params columns declared above, in the same
            ' order.
            ParamsTableMetaData = New Progress.Open4GL.Proxy.TempTableMetaData("Params", Nothing, 10, False)
            ParamsTableMetaData.SetFieldMetaData(1, "Identifier", 0, 4, 0, 0)
            ParamsTableMetaData.SetFieldMetaData(2, "SessionID", 0, 1, 1, 0)
            ParamsTableMetaData.SetFieldMetaData(3, "SubSessionID", 0, 1, 1, 0)
            ParamsTableMetaData.SetFieldMetaData(4, "pOrder", 0, 4, 2, 0)
            ParamsTableMetaData.SetFieldMetaData(5, "VarChar", 0, 1, 3, 0)
            ParamsTableMetaData.SetFieldMetaData(6, "VarInt", 0, 4, 4, 0)
            ParamsTableMetaData.SetFieldMetaData(7, "VarDateTime", 0, 34, 5, 0)
            ParamsTableMetaData.SetFieldMetaData(8, "VarDec", 0, 5, 6, 0)
            ParamsTableMetaData.SetFieldMetaData(9, "VarBlob", 0, 18, 7, 0)
            ParamsTableMetaData.SetFieldMetaData(10, "VarClob", 0, 19, 8, 0)

            ' The field count is 7 here, matching the seven vicCmdJump columns.
            vicCmdJumpTableMetaData = New Progress.Open4GL.Proxy.TempTableMetaData("vicCmdJump", Nothing, 7, False)
            vicCmdJumpTableMetaData.SetFieldMetaData(1, "Identifier", 0, 4, 0, 0)
            vicCmdJumpTableMetaData.SetFieldMetaData(2, "SessionID", 0, 1, 1, 0)
            vicCmdJumpTableMetaData.SetFieldMetaData(3, "SubSessionID", 0, 1, 1, 0)
            vicCmdJumpTableMetaData.SetFieldMetaData(4, "jOrder", 0, 4, 2, 0)
            vicCmdJumpTableMetaData.SetFieldMetaData(5, "JumpCondition", 0, 1, 2, 0)
            vicCmdJumpTableMetaData.SetFieldMetaData(6, "JumpCondOperator", 0, 1, 2, 0)
            vicCmdJumpTableMetaData.SetFieldMetaData(7, "JumpToCmdGroup", 0, 1, 3, 0)

            ' The metadata tables are added in the same order as the DataSet's tables.
            CmdsMetaData = New Progress.Open4GL.Proxy.ProDataSetMetaData("CMDs", Nothing)
            CmdsMetaData.AddDataTable(vicCmdTableMetaData)
            CmdsMetaData.AddDataTable(ParamsTableMetaData)
            CmdsMetaData.AddDataTable(vicCmdJumpTableMetaData)

        Catch ex As Exception
            LogitMsg.Invoke(1, "(0-0060)" & vbCrLf & ex.Message & vbCrLf & ex.Source & vbCrLf & ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the dataset held by this instance, so rows a caller adds or changes show up in the
    ''' three table properties too.
    ''' </summary>
    Public ReadOnly Property GetvbvicCmdsDataSet() As DataSet
        Get
            Return vbvicCmdsDataSet
        End Get
    End Property

    ''' <summary>
    ''' Index 0 is vicCmd only because CreatevicTables adds it first; the next two properties depend
    ''' on that order the same way.
    ''' </summary>
    Public ReadOnly Property GetvbvicCmdTable() As DataTable
        Get
            Return vbvicCmdsDataSet.Tables(0)
        End Get
    End Property
    Public ReadOnly Property GetvbParamsTable() As DataTable
        Get
            Return vbvicCmdsDataSet.Tables(1)
        End Get
    End Property
    Public ReadOnly Property GetvbvicCmdJumpTable() As DataTable
        Get
            Return vbvicCmdsDataSet.Tables(2)
        End Get
    End Property

End Class
