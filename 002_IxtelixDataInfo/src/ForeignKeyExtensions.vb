' Builds SQL text for foreign keys: adding a constraint, dropping it, the ALTER TABLE prefix both
' of those use, and a DELETE that removes child rows with no matching parent row.
' SqlCreateRelation and SqlDropRelation each start from SqlAlterTable, while SqlCheckForeignKey
' joins the parts made by CreateJoinStmnt and CreateWhereStmt, which must agree on the PkTblName
' alias. The output depends on DBAppType: MSSql adds CHECK or NOCHECK clauses and a second batch
' after GO, and Anywhere uses RESTRICT actions and its own drop form. Identifiers are passed
' through DBInfoConstants.GetQuotedString.
Imports Ixtelix.Data.Core.Constants
Imports System.Text

''' <summary>
''' Extensions to the foreign key class
''' </summary>
Public Module ForeignKeyExtensions

    ''' <summary>
    ''' Alias for the parent table in the cleanup statement; the join and the WHERE clause both
    ''' refer to the parent columns through this one name, so they must stay in step.
    ''' </summary>
    Private Const PkTblName As String = "PKTbl"

    ''' <summary>
    ''' Create a foreign key constraint
    ''' </summary>
    ''' <param name="noCheck">If true, adds NoCheck statements</param>
    <Runtime.CompilerServices.Extension>
    Public Function SqlCreateRelation(ByVal relation As ForeignKey, ByVal dbInfo As DatabaseInfo, _
                                      Optional ByVal noCheck As Boolean = False) As String
        If relation Is Nothing Then
            Throw New ArgumentNullException("relation")
        End If

        Dim sql As New StringBuilder()
        ' dbInfo.ForeignKeys has one entry per column pair, so the entries whose Name equals the
        ' relation's (a case-sensitive compare) are this constraint's columns, sorted by Sequence
        ' so the FK and PK lists line up position by position.
        Dim relCols = (From itm In dbInfo.ForeignKeys Where String.Equals(itm.Name, relation.Name)).OrderBy(Function(itm) itm.Sequence).ToList()
        Dim colCount As Integer
        Dim index As Integer

        ' colCount tells each loop when it is at the last entry and must leave out the comma.
        colCount = relCols.Count()

        sql.AppendLine(relation.SqlAlterTable(dbInfo.DBAppType))

        sql.Append(vbTab)
        ' MSSql only: a self-referencing key (PK table equal to FK table by case-sensitive
        ' compare) always gets WITH NOCHECK; otherwise noCheck chooses, e.g. a key between two
        ' different tables with noCheck False gets WITH CHECK.
        If dbInfo.DBAppType = DBAppType.MSSql Then
            If relation.PKTableName = relation.FKTableName Then
                sql.Append("WITH NOCHECK ")
            Else
                If noCheck = True Then
                    sql.Append("WITH NOCHECK ")
                Else
                    sql.Append("WITH CHECK ")
                End If
            End If
        End If
        sql.Append("ADD CONSTRAINT ")
        sql.AppendLine(DBInfoConstants.GetQuotedString(relation.Name))

        sql.Append(vbTab)
        sql.Append("FOREIGN KEY")
        sql.Append("(")
        index = 0
        ' An entry with a null FKColumnName adds neither a name nor a comma.
        For Each fk In relCols
            index += 1
            If fk.FKColumnName IsNot Nothing Then
                sql.Append(DBInfoConstants.GetQuotedString(fk.FKColumnName))
                If index < colCount Then
                    sql.Append(",")
                End If
            End If
        Next
        sql.AppendLine(")")

        sql.Append(vbTab)
        sql.Append("REFERENCES ")
        ' The parent table is qualified with the schema chosen for the app type.
        sql.Append(DBInfoConstants.GetQuotedString(DBInfoConstants.DBSchema(dbInfo.DBAppType)))
        sql.Append(".")
        sql.Append(DBInfoConstants.GetQuotedString(relation.PKTableName))
        sql.Append("(")
        index = 0
        ' The PK columns use the same Sequence order, so the nth FK column pairs with the nth PK
        ' column.
        For Each fk As ForeignKey In relCols
            index += 1
            If fk.PKColumnName IsNot Nothing Then
                sql.Append(DBInfoConstants.GetQuotedString(fk.PKColumnName))
                If index < colCount Then
                    sql.Append(",")
                End If
            End If
        Next
        sql.AppendLine(")")

        ' Anywhere gets RESTRICT for both actions, and every other app type gets NO ACTION.
        If dbInfo.DBAppType = DBAppType.Anywhere Then
            sql.Append(vbTab)
            sql.AppendLine("ON DELETE RESTRICT")

            sql.Append(vbTab)
            sql.AppendLine("ON UPDATE RESTRICT")
        Else
            sql.Append(vbTab)
            sql.AppendLine("ON DELETE NO ACTION")

            sql.Append(vbTab)
            sql.AppendLine("ON UPDATE NO ACTION")
        End If

        ' For MSSql a GO line ends the batch, then a second ALTER TABLE enables or disables the
        ' constraint by the same self-reference and noCheck rule as the WITH clause. For one
        ' column pair with noCheck False the result is the ALTER TABLE, WITH CHECK ADD CONSTRAINT,
        ' FOREIGN KEY, REFERENCES and two NO ACTION lines, then GO and a CHECK CONSTRAINT
        ' statement with no trailing newline.
        If dbInfo.DBAppType = DBAppType.MSSql Then
            sql.AppendLine("GO")
            sql.Append(relation.SqlAlterTable(dbInfo.DBAppType))
            If relation.PKTableName = relation.FKTableName Then
                sql.Append(" NOCHECK CONSTRAINT ")
            Else
                If noCheck = True Then
                    sql.Append(" NOCHECK CONSTRAINT ")
                Else
                    sql.Append(" CHECK CONSTRAINT ")
                End If
            End If
            sql.Append(DBInfoConstants.GetQuotedString(relation.Name))
        End If

        Return sql.ToString()
    End Function

    ''' <summary>
    ''' Create a statement to drop a foreign key constraint
    ''' </summary>
    <Runtime.CompilerServices.Extension>
    Public Function SqlDropRelation(ByVal relation As ForeignKey, ByVal dbAppType As DBAppType) As String
        If relation Is Nothing Then
            Throw New ArgumentNullException("relation")
        End If

        Dim sql As New StringBuilder()

        ' The drop is wrapped in an OBJECT_ID test so it does nothing when the object is absent;
        ' the names in this test are not quoted. Anywhere tests for the FK table, and other types
        ' test for the constraint itself with type 'F', the SQL Server foreign key type.
        sql.Append("IF OBJECT_ID('")
        sql.Append(DBInfoConstants.DBSchema(dbAppType))
        sql.Append(".")
        If dbAppType = DBAppType.Anywhere Then
            sql.Append(relation.FKTableName)
            sql.AppendLine("') IS NOT NULL")
        Else
            sql.Append(relation.Name)
            sql.AppendLine("', 'F') IS NOT NULL")
        End If
        ' The guarded statement goes on the next line, indented by a tab; Anywhere uses DROP
        ' FOREIGN KEY and other types use DROP CONSTRAINT.
        sql.Append(vbTab)
        sql.Append(relation.SqlAlterTable(dbAppType))
        sql.Append(" DROP ")
        If dbAppType = DBAppType.Anywhere Then
            sql.Append("FOREIGN KEY ")
        Else
            sql.Append("CONSTRAINT ")
        End If
        sql.Append(DBInfoConstants.GetQuotedString(relation.Name))

        Return sql.ToString()
    End Function

    ''' <summary>
    ''' Create the alter table statement for the relation
    ''' </summary>
    <Runtime.CompilerServices.Extension>
    Public Function SqlAlterTable(ByVal fk As ForeignKey, ByVal dbAppType As DBAppType) As String
        ' The result is "ALTER TABLE" plus the schema-qualified FK (child) table with no trailing
        ' space or newline, so callers must add their own separator; the constraint is always
        ' altered on the child side.
        If fk Is Nothing Then
            Throw New ArgumentNullException("fk")
        End If

        Dim sql As New StringBuilder()

        sql.Append("ALTER TABLE ")
        sql.Append(DBInfoConstants.GetQuotedString(DBInfoConstants.DBSchema(dbAppType)))
        sql.Append(".")
        sql.Append(DBInfoConstants.GetQuotedString(fk.FKTableName))
        Return sql.ToString()
    End Function

    ''' <summary>
    ''' Create a statement that will delete all data that violates 
    ''' the given relation
    ''' </summary>
    <Runtime.CompilerServices.Extension>
    Public Function SqlCheckForeignKey(ByVal rel As ShemaRelation) As String
        ' The statement has two FROM clauses, a DELETE form that filters the target by a join. For
        ' one pair ParentId to Id it reads DELETE FROM Child FROM Child LEFT OUTER JOIN Parent AS
        ' PKTbl ON Child.ParentId = PKTbl.Id WHERE (Child.ParentId Is Not NULL) AND (PKTbl.Id IS
        ' NULL), with names quoted.
        If rel Is Nothing Then
            Throw New ArgumentNullException("rel")
        End If

        Dim sql As New StringBuilder()

        sql.Append("DELETE FROM ")
        sql.Append(DBInfoConstants.GetQuotedString(rel.FKTableName))

        sql.Append(" ")
        sql.Append(CreateJoinStmnt(rel))

        sql.Append(" ")
        sql.Append(CreateWhereStmt(rel))

        Return sql.ToString()
    End Function

    Private Function CreateJoinStmnt(ByVal rel As ShemaRelation) As String
        If rel Is Nothing Then
            Throw New ArgumentNullException("rel")
        End If

        Dim sql As New StringBuilder()
        ' joinOn collects only the ON conditions, and its length tells whether an AND is needed
        ' before the next one; with no columns the result ends in "ON " with nothing after it.
        Dim joinOn As New StringBuilder()

        sql.Append("FROM ")
        sql.Append(DBInfoConstants.GetQuotedString(rel.FKTableName))
        sql.Append(" LEFT OUTER JOIN ")
        sql.Append(DBInfoConstants.GetQuotedString(rel.PKTableName))
        sql.Append(" AS ")
        sql.Append(PkTblName)

        sql.Append(" ON ")
        ' Each pair compares the child column, qualified by the child table name, with the parent
        ' column through the alias, and all pairs must match.
        For Each col In rel.Columns
            If joinOn.Length > 0 Then
                joinOn.Append(" AND ")
            End If
            joinOn.Append(DBInfoConstants.GetQuotedString(rel.FKTableName))
            joinOn.Append(".")
            joinOn.Append(DBInfoConstants.GetQuotedString(col.FKColumnName))
            joinOn.Append(" = ")
            joinOn.Append(PkTblName)
            joinOn.Append(".")
            joinOn.Append(DBInfoConstants.GetQuotedString(col.PKColumnName))
        Next
        sql.Append(joinOn.ToString())

        Return sql.ToString()
    End Function

    ''' <summary>
    ''' A left join with no matching parent leaves the alias columns null, so a null PK column
    ''' together with a non-null FK column marks an orphan row; rows with a null FK value are kept
    ''' because they reference nothing.
    ''' </summary>
    Private Function CreateWhereStmt(ByVal rel As ShemaRelation) As String
        If rel Is Nothing Then
            Throw New ArgumentNullException("rel")
        End If

        Dim whereStmnt As New StringBuilder()

        For Each col In rel.Columns
            If whereStmnt.Length > 0 Then
                whereStmnt.Append(" AND ")
            End If
            whereStmnt.Append("(")
            whereStmnt.Append(DBInfoConstants.GetQuotedString(rel.FKTableName))
            whereStmnt.Append(".")
            whereStmnt.Append(DBInfoConstants.GetQuotedString(col.FKColumnName))
            whereStmnt.Append(" Is Not NULL)")

            ' Inside each pair the two tests are joined by AND; pairs are also joined by AND, so a
            ' row is deleted only when every pair meets both tests.
            whereStmnt.Append(" AND ")

            whereStmnt.Append("(")
            whereStmnt.Append(PkTblName)
            whereStmnt.Append(".")
            whereStmnt.Append(DBInfoConstants.GetQuotedString(col.PKColumnName))
            whereStmnt.Append(" IS NULL)")
        Next

        Return "WHERE " + whereStmnt.ToString()
    End Function

End Module
