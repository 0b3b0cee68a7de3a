Imports System.Xml
Imports Valtatia.DatabaseUpgrade
Imports Xunit

Public Class UpgraderTests

    ''' <summary>
    ''' This is the identity column every Orders table starts with. Tests swap it out with Replace
    ''' to change only the key column's type.
    ''' </summary>
    Private Const ORDERS_ID As String = "<Column name=""OrderID"" type=""int"" nullable=""false"" identity=""true"" />"

    ''' <summary>
    ''' Wraps table and view fragments in a Database element and parses them, so each test can state
    ''' its schema inline.
    ''' </summary>
    Private Shared Function Db(strTables As String, Optional strViews As String = "") As Database
        Return Schema.LoadSchemaFromString("<Database><Tables>" & strTables & "</Tables><Views>" & strViews & "</Views></Database>")
    End Function

    ''' <summary>
    ''' strRest comes after the primary key, which is where index and foreign-key fragments go.
    ''' </summary>
    Private Shared Function Orders(strColumns As String, Optional strRest As String = "") As String
        Return "<Table name=""Orders""><Columns>" & ORDERS_ID & strColumns & "</Columns><PrimaryKeys><Key>OrderID</Key></PrimaryKeys>" & strRest & "</Table>"
    End Function

    <Fact>
    Public Sub NewTableIsCreatedWithItsIndexesAndViews()
        Dim lstLog As New List(Of String)
        Dim dRequired = Db(Orders("<Column name=""Notes"" type=""nvarchar(max)"" /><Column name=""Total"" type=""decimal(18,4)"" nullable=""false"" default=""(0)"" />",
                                  "<Indexes><Index name=""IX_Total"" unique=""false""><Column>Total</Column></Index></Indexes>"),
                           "<View name=""OrderTotals""><Sql>SELECT [Total] FROM [Orders]</Sql></View>")

        ' An empty Database as the current schema means everything required must be created.
        Dim lstScripts = Schema.GenerateUpgradeScripts(New Database, dRequired, lstLog)

        ' Scripts come in dependency order: the table, then its index, then the view that reads
        ' it. A column with no nullable attribute gets NULL, and the default "(0)" is wrapped
        ' again as DEFAULT ((0)).
        Assert.Equal({"CREATE TABLE [Orders] ([OrderID] [INT] NOT NULL IDENTITY(1,1), [Notes] [NVARCHAR](MAX) NULL, [Total] [DECIMAL](18,4) NOT NULL DEFAULT ((0)), PRIMARY KEY CLUSTERED ([OrderID] ASC));",
                      "CREATE NONCLUSTERED INDEX [IX_Total] ON [Orders] ([Total] ASC) ON [PRIMARY];",
                      "CREATE VIEW [dbo].[OrderTotals]" & vbCrLf & "AS" & vbCrLf & "SELECT [Total] FROM [Orders];"}, lstScripts)
        ' The log holds the upper-cased names of created objects.
        Assert.Equal({"ORDERS", "ORDERTOTALS"}, lstLog)
    End Sub

    <Fact>
    Public Sub AddedColumnIsAdded()
        Dim lstLog As New List(Of String)
        Dim lstScripts = Schema.GenerateUpgradeScripts(Db(Orders("")), Db(Orders("<Column name=""Notes"" type=""nvarchar(50)"" />")), lstLog)

        Assert.Equal({"ALTER TABLE [Orders] ADD [Notes] [NVARCHAR](50) NULL;"}, lstScripts)
        ' An added column is logged as table and column, upper-cased and joined by a dot.
        Assert.Equal({"ORDERS.NOTES"}, lstLog)
    End Sub

    <Fact>
    Public Sub ChangedColumnTypeIsAlteredAndItsDefaultPutBack()
        Dim dCurrent = Db(Orders("<Column name=""Qty"" type=""int"" nullable=""false"" default=""(0)"" defaultConstraint=""DF_Orders_Qty"" />"))
        Dim dRequired = Db(Orders("<Column name=""Qty"" type=""bigint"" nullable=""false"" default=""(0)"" />"))

        ' SQL Server will not alter a column while a default constraint is bound to it. So the
        ' named constraint is dropped first, and the default is added back, unnamed, after the
        ' type change.
        Assert.Equal({"ALTER TABLE [Orders] DROP CONSTRAINT [DF_Orders_Qty];",
                      "ALTER TABLE [Orders] ALTER COLUMN [Qty] [BIGINT] NOT NULL;",
                      "ALTER TABLE [Orders] ADD DEFAULT ((0)) FOR [Qty];"}, Schema.GenerateUpgradeScripts(dCurrent, dRequired))
    End Sub

    <Fact>
    Public Sub WiderOrDifferentlyCasedTypesAreKept()
        Dim dCurrent = Db(Orders("<Column name=""Notes"" type=""nvarchar(100)"" /><Column name=""Qty"" type=""bigint"" /><Column name=""Price"" type=""decimal(18,4)"" />"))
        Dim dRequired = Db(Orders("<Column name=""notes"" type=""VARCHAR(50)"" /><Column name=""Qty"" type=""int"" /><Column name=""Price"" type=""decimal(10,2)"" />"))

        ' No scripts are produced: names match regardless of case, and a wider current type is
        ' kept over a narrower required one. For the decimal case below, current (18,4) has 14
        ' integer digits and scale 4, while required (20,1) has 19 and 1. Taking 19 and 4 gives
        ' (23,4).
        Assert.Empty(Schema.GenerateUpgradeScripts(dCurrent, dRequired))
        ' Decimal keeps the larger integer part and the larger scale.
        Assert.Equal({"ALTER TABLE [Orders] ALTER COLUMN [Price] [DECIMAL](23,4) NULL;"},
                     Schema.GenerateUpgradeScripts(dCurrent, Db(Orders("<Column name=""Notes"" type=""nvarchar(100)"" /><Column name=""Qty"" type=""bigint"" /><Column name=""Price"" type=""decimal(20,1)"" />"))))
    End Sub

    <Fact>
    Public Sub RebuiltTableCopiesCompatibleColumnsOnly()
        Dim dCurrent = Db(Orders("<Column name=""Code"" type=""nvarchar(20)"" />"))
        Dim strRequiredId = "<Column name=""OrderID"" type=""bigint"" nullable=""false"" identity=""true"" />"

        ' Widening the identity key yields a single batch that rebuilds the table, copying each
        ' column with a CAST to its required type.
        Dim strBatch = Schema.GenerateUpgradeScripts(dCurrent, Db(Orders("<Column name=""Code"" type=""nvarchar(20)"" />").Replace(ORDERS_ID, strRequiredId))).Single
        Assert.Contains("SELECT CAST([OrderID] AS [BIGINT]), CAST([Code] AS [NVARCHAR](20)) FROM [Orders]", strBatch)

        ' nvarchar(20) to int is not a copy the rebuild accepts, so generating scripts fails.
        ' xUnit's Assert.Throws requires the thrown type to be exactly Exception.
        Assert.Throws(Of Exception)(Sub() Schema.GenerateUpgradeScripts(dCurrent, Db(Orders("<Column name=""Code"" type=""int"" />").Replace(ORDERS_ID, strRequiredId))))

        ' A rebuilt table's own foreign key is dropped once and added back after the rebuild.
        Dim strKey = "<ForeignKeys><ForeignKey name=""FK_Orders_Orders"" referencedTable=""Orders"" onUpdate=""NoAction"" onDelete=""NoAction""><Reference column=""ParentID"" referencedColumn=""OrderID"" /></ForeignKey></ForeignKeys>"
        ' The table refers to itself, so its own foreign key has to be dropped before the rebuild
        ' and restored after it.
        Dim lstScripts = Schema.GenerateUpgradeScripts(Db(Orders("<Column name=""ParentID"" type=""int"" />", strKey)),
                                                       Db(Orders("<Column name=""ParentID"" type=""int"" />", strKey).Replace(ORDERS_ID, strRequiredId)))
        Assert.Equal("ALTER TABLE [Orders] DROP CONSTRAINT [FK_Orders_Orders];", lstScripts(0))
        Assert.Equal("ALTER TABLE [Orders] ADD CONSTRAINT [FK_Orders_Orders] FOREIGN KEY ([ParentID]) REFERENCES [Orders] ([OrderID]) ON UPDATE NO ACTION ON DELETE NO ACTION;", lstScripts.Last)
        ' There are three scripts: the drop, the rebuild batch and the add.
        Assert.Equal(3, lstScripts.Count)
    End Sub

    <Fact>
    Public Sub ChangedForeignKeyIsDroppedAndAddedWhenAdjustingKeys()
        ' {0} fills in the delete action, so the two schemas differ only in that rule.
        Dim strLines = "<Table name=""Lines""><Columns><Column name=""OrderID"" type=""int"" nullable=""false"" /></Columns><ForeignKeys>" &
                       "<ForeignKey name=""FK_Lines_Orders"" referencedTable=""Orders"" onUpdate=""NoAction"" onDelete=""{0}""><Reference column=""OrderID"" referencedColumn=""OrderID"" /></ForeignKey></ForeignKeys></Table>"

        ' Only the delete action changes. ForeignKeysAdjustExisting is set, so the existing key is
        ' replaced.
        Dim lstScripts = Schema.GenerateUpgradeScripts(Db(Orders("") & String.Format(strLines, "NoAction")), Db(Orders("") & String.Format(strLines, "Cascade")),
                                                       New UpgradeOptions With {.ForeignKeysAdjustExisting = True})

        Assert.Equal({"ALTER TABLE [Lines] DROP CONSTRAINT [FK_Lines_Orders];",
                      "ALTER TABLE [Lines] ADD CONSTRAINT [FK_Lines_Orders] FOREIGN KEY ([OrderID]) REFERENCES [Orders] ([OrderID]) ON UPDATE NO ACTION ON DELETE CASCADE;"}, lstScripts)
    End Sub

    <Fact>
    Public Sub CombinedSchemaKeepsTheIndexesOfTheAppliedSchema()
        ' The second schema supplies IX_ID, which the first lacks, and the combined table carries
        ' it.
        Dim dCombined = Schema.CombineSchema(Db(Orders("")), Db(Orders("", "<Indexes><Index name=""IX_ID"" unique=""true""><Column>OrderID</Column></Index></Indexes>")))

        Assert.Equal("IX_ID", dCombined.Tables.Single.Indexes.Single.IndexName)
    End Sub

    <Fact>
    Public Sub SchemaFileLoadsAndSavesBackUnchanged()
        Dim strXml = "<?xml version=""1.0"" encoding=""utf-8""?>
<Database>
  <Tables>
    <Table name=""Orders"">
      <Columns>
        <Column name=""OrderID"" type=""int"" nullable=""false"" identity=""true"" />
        <Column name=""CompanyID"" type=""uniqueidentifier"" nullable=""false"" />
        <Column name=""Notes"" type=""nvarchar(max)"" nullable=""true"" />
        <Column name=""Total"" type=""decimal(18,4)"" nullable=""false"" default=""(0)"" defaultConstraint=""DF_Orders_Total"" />
      </Columns>
      <PrimaryKeys>
        <Key>OrderID</Key>
      </PrimaryKeys>
      <Indexes>
        <Index name=""IX_Orders_CompanyID"" unique=""false"">
          <Column>CompanyID</Column>
        </Index>
      </Indexes>
      <ForeignKeys>
        <ForeignKey name=""FK_Orders_Company"" referencedTable=""Company"" onUpdate=""NoAction"" onDelete=""Cascade"">
          <Reference column=""CompanyID"" referencedColumn=""CompanyID"" />
        </ForeignKey>
      </ForeignKeys>
    </Table>
    <Table name=""Company"">
      <Columns>
        <Column name=""CompanyID"" type=""uniqueidentifier"" nullable=""false"" />
      </Columns>
    </Table>
  </Tables>
  <Views>
    <View name=""OrderTotals"">
      <Sql>SELECT [OrderID], [Total]
FROM [Orders] WHERE [Total] &gt; 0</Sql>
    </View>
  </Views>
</Database>"
        ' XmlDocument drops indentation whitespace when loading by default, so the OuterXml
        ' comparisons below ignore formatting.
        Dim xdOriginal As New XmlDocument
        xdOriginal.LoadXml(strXml)

        Dim dDatabase = Schema.LoadSchemaFromString(strXml)

        ' The onDelete text is parsed into the CascadeAction enum.
        Assert.Equal(CascadeAction.Cascade, dDatabase.Tables(0).ForeignKeys(0).DeleteAction)
        ' Saving the parsed model must rebuild the same document, including the escaped &gt; in
        ' the view SQL and the defaultConstraint attribute.
        Assert.Equal(xdOriginal.OuterXml, Schema.SaveSchemaXmlDocument(dDatabase).OuterXml)
        ' The schema also round-trips through its string form: saved to text, loaded, then saved
        ' again.
        Assert.Equal(xdOriginal.OuterXml, Schema.SaveSchemaXmlDocument(Schema.LoadSchemaFromString(Schema.SaveSchemaXmlString(dDatabase))).OuterXml)
    End Sub

End Class
