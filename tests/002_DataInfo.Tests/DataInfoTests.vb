Imports System.Data.Odbc
Imports Ixtelix.Data.Core
Imports Ixtelix.Data.Info
Imports Xunit

''' <summary>
''' Reads the schema of three related tables in the MariaDB database named by IXTELIX_TEST_ODBC
''' (see .ci/db). MariaDB reports itself as DBAppType Unknown and is read with the unprefixed SqlStrings.
''' </summary>
Public Class DataInfoTests

    Private Shared ReadOnly ConnStr As String = Environment.GetEnvironmentVariable("IXTELIX_TEST_ODBC")

    Private Shared Function OpenInfo() As DatabaseInfo
        Using conn As New OdbcConnection(ConnStr)
            conn.Open()
            ' Child tables are listed before the tables they reference, so the foreign keys do not
            ' block the drop.
            For Each stmt In {"DROP TABLE IF EXISTS [t002_items], [t002_orders], [t002_customers], [t002_notes], [t002_users]",
                             "CREATE TABLE [t002_customers] ([Id] INT NOT NULL PRIMARY KEY, [Name] VARCHAR(30) NOT NULL, [Since] DATE NULL)",
                             "CREATE TABLE [t002_orders] ([Id] INT NOT NULL AUTO_INCREMENT PRIMARY KEY, [CustomerId] INT NOT NULL, [Total] DECIMAL(10,2) NULL, [Ordered] DATETIME NULL, " &
                             "CONSTRAINT [FK_t002_orders_customers] FOREIGN KEY ([CustomerId]) REFERENCES [t002_customers] ([Id]))",
                             "CREATE TABLE [t002_items] ([OrderId] INT NOT NULL, [Pos] INT NOT NULL, [Weight] DOUBLE NULL, PRIMARY KEY ([OrderId], [Pos]), " &
                             "CONSTRAINT [FK_t002_items_orders] FOREIGN KEY ([OrderId]) REFERENCES [t002_orders] ([Id]))",
                             "CREATE TABLE [t002_users] ([Id] INT NOT NULL PRIMARY KEY)",
                             "CREATE TABLE [t002_notes] ([Id] INT NOT NULL PRIMARY KEY, [CreatedBy] INT NOT NULL, [ChangedBy] INT NOT NULL, " &
                             "CONSTRAINT [FK_t002_notes_created] FOREIGN KEY ([CreatedBy]) REFERENCES [t002_users] ([Id]), " &
                             "CONSTRAINT [FK_t002_notes_changed] FOREIGN KEY ([ChangedBy]) REFERENCES [t002_users] ([Id]))",
                             "INSERT INTO [t002_users] VALUES (1), (2)",
                             "INSERT INTO [t002_notes] VALUES (1, 1, 2)"}
                Using cmd As New OdbcCommand(stmt, conn)
                    cmd.ExecuteNonQuery()
                End Using
            Next
        End Using
        ' DatabaseInfo is disposable, and each test wraps it in a Using block.
        Return New DatabaseInfo(ProviderName.Odbc, ConnStr)
    End Function

    <Fact>
    Public Sub ColumnTypesOfTheDatabaseConvert()
        Using info = OpenInfo()
            Assert.Equal(DBAppType.Unknown, info.DBAppType)
            Assert.True(info.ExistsTable("t002_orders"))

            Dim types = info.GetColumns("t002_orders").Concat(info.GetColumns("t002_customers")).
                ToDictionary(Function(c) c.TableName & "." & c.ColumnName, Function(c) c.GetAtDataTypeInfo())
            Assert.Equal(AtDataType.Int, types("t002_orders.Id").DataType)
            Assert.Equal(AtDataType.Decimal, types("t002_orders.Total").DataType)
            Assert.Equal(AtDataType.DateTime, types("t002_orders.Ordered").DataType)
            ' A DATE column maps to SmallDateTime, while DATETIME maps to DateTime.
            Assert.Equal(AtDataType.SmallDateTime, types("t002_customers.Since").DataType)
            Assert.Equal("varchar(30)", DataTypeConversion.GetSqlDataType(types("t002_customers.Name"), info.DBAppType))
            Assert.Equal(Data.DbType.Decimal, DataTypeConversion.GetDbType(types("t002_orders.Total").DataType))

            ' The AUTO_INCREMENT on t002_orders.Id counts as an identity column. t002_items has
            ' none.
            Assert.True(info.HasIdentityColumn("t002_orders"))
            Assert.False(info.HasIdentityColumn("t002_items"))
            ' The key columns match regardless of order, since the list gives (Pos, OrderId) while
            ' the key was declared as (OrderId, Pos). A subset of the key does not match.
            Assert.True(info.ExistsPrimaryKey("t002_items", New List(Of String) From {"Pos", "OrderId"}))
            Assert.False(info.ExistsPrimaryKey("t002_items", New List(Of String) From {"Pos"}))
        End Using
    End Sub

    <Fact>
    Public Sub TablesAreSortedByTheirForeignKeys()
        Using info = OpenInfo()
            ' t002_items has exactly one foreign key, so Single does not throw.
            Dim fk = info.GetForeignKeys("t002_items").Single()
            Assert.Equal({"t002_orders", "Id", "OrderId"}, {fk.PKTableName, fk.PKColumnName, fk.FKColumnName})

            Dim sorted = DependencySorting.FindDependentTables(info, "t002_customers")
            ' The chain customers, then orders, then items gives the levels 1, 2 and 3 in
            ' referencing order.
            Assert.Equal({"t002_customers", "t002_orders", "t002_items"}, sorted.Select(Function(t) t.Name).ToArray())
            Assert.Equal({1, 2, 3}, sorted.Select(Function(t) t.HierarchyLevel).ToArray())

            ' A table that no other table references stands alone.
            Assert.Equal({"t002_items"}, DependencySorting.FindDependentTables(info, "t002_items").Select(Function(t) t.Name).ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub EachForeignKeyOfAChildTableSelectsTheRowsToDelete()
        Using info = OpenInfo()
            ' The note references user 1 through CreatedBy only, and user 2 through ChangedBy only.
            Assert.Equal({"DELETE [t002_notes] WHERE ([CreatedBy] = 1)", "DELETE [t002_users] WHERE [Id] = 1"},
                         DelDataWithDependencies.GetDelSqlStmnts(info, "t002_users", "[Id] = 1"))
            Assert.Equal({"DELETE [t002_notes] WHERE ([ChangedBy] = 2)", "DELETE [t002_users] WHERE [Id] = 2"},
                         DelDataWithDependencies.GetDelSqlStmnts(info, "t002_users", "[Id] = 2"))
        End Using
    End Sub

End Class
