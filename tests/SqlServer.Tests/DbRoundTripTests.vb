Imports System.Data.SqlClient
Imports Xunit

' Runs the PelneLor Db class DbSmsUnitOfMeasure through System.Data.SqlClient against the SQL Server
' stand-in (stubs/SqlServer), which must be listening on 127.0.0.1:SQLSERVER_STANDIN_PORT (default 1433).
Public Class DbRoundTripTests
    Private Shared ReadOnly ConnectionString As String =
        "Server=127.0.0.1," & If(Environment.GetEnvironmentVariable("SQLSERVER_STANDIN_PORT"), "1433") &
        ";Database=SqlServerTests;User ID=sa;Password=standin;Encrypt=false"

    Public Sub New()
        Using conn = Open()
            Exec(conn, "DROP TABLE IF EXISTS [UnitOfMeasure]")
            Exec(conn, "CREATE TABLE [UnitOfMeasure] ([UnitOfMeasureID] INT IDENTITY(1,1) NOT NULL, [UnitOfMeasureDescription] NVARCHAR(50) NULL, [UnitOfMeasureActive] BIT NOT NULL, PRIMARY KEY CLUSTERED ([UnitOfMeasureID] ASC))")
        End Using
    End Sub

    Private Shared Function Open() As SqlConnection
        Dim conn As New SqlConnection(ConnectionString)
        conn.Open()
        Return conn
    End Function

    Private Shared Sub Exec(conn As SqlConnection, sql As String, Optional tx As SqlTransaction = Nothing)
        Using cmd As New SqlCommand(sql, conn, tx)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Private Shared Function Uom(description As String, active As Boolean) As DbSmsUnitOfMeasure
        Return New DbSmsUnitOfMeasure With {.UnitOfMeasureDescription = description, .UnitOfMeasureActive = active}
    End Function

    <Fact>
    Public Sub SavesLoadsMergesSyncsAndDeletes()
        Using conn = Open()
            Dim kg = Uom("kg", True)
            kg.Save(conn)
            Assert.True(kg.UnitOfMeasureID > 0)
            kg.UnitOfMeasureDescription = "kilogram"
            kg.Save(conn)
            Dim loaded = DbSmsUnitOfMeasure.LoadByID(kg.UnitOfMeasureID, conn)
            Assert.Equal("kilogram", loaded.UnitOfMeasureDescription)
            Assert.True(loaded.UnitOfMeasureActive)

            ' Bulk save: one dirty existing record and two new ones, whose generated IDs come back.
            Dim piece = Uom("each", False), box = Uom("box", True)
            loaded.UnitOfMeasureActive = False
            Dim saved = DbSmsUnitOfMeasure.Save(New List(Of DbSmsUnitOfMeasure) From {loaded, piece, box}, conn)
            Assert.Equal(2, saved.Inserted)
            Assert.Equal(1, saved.Updated)
            Assert.True(piece.UnitOfMeasureID > 0 AndAlso box.UnitOfMeasureID > 0 AndAlso piece.UnitOfMeasureID <> box.UnitOfMeasureID)
            Dim all = DbSmsUnitOfMeasure.LoadAll(conn)
            Assert.Equal(3, all.Count)
            Assert.False(all.Single(Function(x) x.UnitOfMeasureID = kg.UnitOfMeasureID).UnitOfMeasureActive)
            Assert.Equal("box", DbSmsUnitOfMeasure.LoadByID(box.UnitOfMeasureID, conn).UnitOfMeasureDescription)

            ' Sync keeps only the listed rows: kg is deleted, box updated, a new one inserted.
            box.UnitOfMeasureDescription = "carton"
            Dim synced = DbSmsUnitOfMeasure.Sync(New List(Of DbSmsUnitOfMeasure) From {piece, box, Uom("pack", True)}, conn)
            Assert.Equal(1, synced.Inserted)
            Assert.Equal(1, synced.Updated)
            Assert.Equal(1, synced.Deleted)
            Assert.Null(DbSmsUnitOfMeasure.LoadByID(kg.UnitOfMeasureID, conn))
            Assert.Equal("carton", DbSmsUnitOfMeasure.LoadByID(box.UnitOfMeasureID, conn).UnitOfMeasureDescription)
            Assert.Equal(2, DbSmsUnitOfMeasure.LoadAllActive(conn).Count)

            Assert.Equal(2, DbSmsUnitOfMeasure.Delete(New List(Of DbSmsUnitOfMeasure) From {piece, box}, conn))
            Assert.Equal(1, DbSmsUnitOfMeasure.GetCount(conn))
        End Using
    End Sub

    <Fact>
    Public Sub RolledBackTransactionLeavesNoRowsWhileAnotherCommits()
        Using conn1 = Open(), conn2 = Open()
            Dim tx1 = conn1.BeginTransaction(), tx2 = conn2.BeginTransaction()
            Dim kept = Uom("kept", True), dropped = Uom("dropped", True)
            DbSmsUnitOfMeasure.Save(New List(Of DbSmsUnitOfMeasure) From {kept}, conn1, tx1)
            dropped.Save(conn2, tx2)
            Assert.Equal(1, DbSmsUnitOfMeasure.GetCount(conn2, tx2))
            tx1.Commit()
            tx2.Rollback()
            Assert.Equal("kept", DbSmsUnitOfMeasure.LoadAll(conn2).Single().UnitOfMeasureDescription)
        End Using
    End Sub

    <Fact>
    Public Sub FailingStatementRaisesSqlExceptionAndConnectionStaysUsable()
        Using conn = Open()
            Dim tx = conn.BeginTransaction()
            Uom("first", True).Save(conn, tx)
            Dim ex = Assert.Throws(Of SqlException)(Sub() Exec(conn, "INSERT INTO [UnitOfMeasure] ([UnitOfMeasureDescription]) VALUES (N'no active flag')", tx))
            Assert.Equal(515, ex.Number)
            tx.Commit()
            Assert.Equal(1, DbSmsUnitOfMeasure.GetCount(conn))
        End Using
    End Sub
End Class
