Imports System.Data.SqlClient
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports Xunit

' Starts the SQL Server stand-in from stubs/ on a free loopback port, with a database of its own.
Public Class StandIn
    Implements IDisposable
    Public ReadOnly Server As String
    Private ReadOnly Process As Process

    Public Sub New()
        Dim data = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
        File.WriteAllText(Path.Combine(data, "Shop.sql"),
            "CREATE TABLE SOS_CT (CT_ID int PRIMARY KEY, Name nvarchar(50), OPENED_ON datetime, Qty int, Amount decimal(10,2), Active bit, Rate float);" &
            "CREATE TABLE SOS_CR (ID int PRIMARY KEY, CT_ID int, Note varchar(20));" &
            "CREATE TABLE NO_KEY (Entry nvarchar(20));")
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Server = "127.0.0.1," & port
        Dim exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SqlServer.exe")
        Process = Process.Start(New ProcessStartInfo("mono", $"""{exe}"" {port} tester Secret1 ""{data}""") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Process.StandardOutput.ReadLine() ' written once it listens
    End Sub

    Public Function NewDA(Optional password As String = "Secret1") As DA
        Return New DA With {.Server = Server, .Database = "Shop", .UserID = "tester", .Password = password,
            .OutputFolder = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName}
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Process.Kill()
    End Sub
End Class

Public Class DATests
    Implements IClassFixture(Of StandIn)
    Private ReadOnly StandIn As StandIn

    Public Sub New(standIn As StandIn)
        Me.StandIn = standIn
    End Sub

    Private Shared Function Output(builder As DA, ParamArray parts As String()) As String
        Return File.ReadAllText(Path.Combine(builder.OutputFolder.TrimEnd("\"c), Path.Combine(parts)))
    End Function

    <Fact>
    Public Sub GetTables_ListsOnlyTheSosUserTablesSortedByName()
        Dim names = StandIn.NewDA().GetTables().Rows.Cast(Of DataRow)().Select(Function(r) r("name").ToString())
        Assert.Equal({"SOS_CR", "SOS_CT"}, names)
    End Sub

    <Fact>
    Public Sub GetTableSchema_ReportsBaseTableColumnKeyAndType()
        Dim schema = StandIn.NewDA().GetTableSchema("SELECT CT_ID, Name, Amount FROM SOS_CT")
        Assert.Equal({"SOS_CT|CT_ID|True|System.Int32", "SOS_CT|Name|False|System.String", "SOS_CT|Amount|False|System.Decimal"},
                     schema.Rows.Cast(Of DataRow)().Select(Function(r) String.Join("|", r("BaseTableName"), r("BaseColumnName"), r("IsKey"), r("DataType"))))
    End Sub

    <Fact>
    Public Sub BuildDA_Table_WritesAllEightFilesNamedThroughCamelBack()
        Dim builder = StandIn.NewDA()
        builder.AppName = "Shop"
        builder.BuildDA("SOS_CT", DA.DataAdapterType.Table)
        builder.BuildDA("SOS_CR", DA.DataAdapterType.Table)
        Dim model = Output(builder, "Models", "SosCt.cs")
        For Each line In {"namespace Shop.Models", "public partial class SosCt", "public int CtId ", "public string Name ", "public DateTime? OpenedOn ",
                          "public int? Qty ", "public decimal? Amount ", "public Boolean? Active ", "public object Rate "}
            Assert.Contains(line, model)
        Next
        ' Each property is named through camelBack and mapped to its column; each statement ends.
        Dim context = Output(builder, "Models", "SosCtContext.cs")
        Assert.Matches("entity\.HasKey\(e => e\.CtId\);\s*entity\.Property\(e => e\.CtId\)\.HasColumnName\(""CT_ID""\);", context)
        Assert.Matches("entity\.Property\(e => e\.OpenedOn\)\s*\.HasColumnName\(""OPENED_ON""\)\s*\.HasColumnType", context)
        Assert.Matches("entity\.Property\(e => e\.Qty\)\s*\.HasColumnName\(""Qty""\);", context)
        Assert.Contains("public virtual DbSet<SosCt> SosCt { get; set; }", context)
        ' Only the master context overrides OnModelCreating, calling each table's method.
        Assert.DoesNotContain("override", context)
        Dim master = Output(builder, "Models", "ShopContext.cs")
        Assert.Contains("public partial class ShopDBContext : DbContext", master)
        Assert.Matches("override void OnModelCreating\(ModelBuilder modelBuilder\)\s*\{\s*OnModelCreatingSosCt\(modelBuilder\);\s*OnModelCreatingSosCr\(modelBuilder\);", master)
        Dim controller = Output(builder, "Controllers", "SosCtController.cs")
        Assert.Contains("public class SosCtController : Controller", controller)
        Assert.Contains(".OrderBy(SosCt => SosCt.CtId)", controller)
        Assert.Matches("\[HttpPost\]\s*\[ValidateAntiForgeryToken\]\s*public IActionResult Delete\(int\? CtId", controller)
        Dim index = Output(builder, "Views", "SosCt", "Index.cshtml")
        Assert.Contains("item.OpenedOn)", index)
        Assert.Contains("<form asp-action=""Delete"" asp-route-CtId=""@item.CtId"" method=""post""", index)
        Assert.Contains("<input hidden asp-for=""CtId"" />", Output(builder, "Views", "SosCt", "Edit.cshtml"))
        For Each view In {"Index", "Create", "Edit", "Details"}
            Assert.Contains("Shop.Models.SosCt", Output(builder, "Views", "SosCt", view & ".cshtml"))
        Next
    End Sub

    <Fact>
    Public Sub BuildDA_Custom_NamesFilesAfterTheFirstColumnsTableWithOnlyTheSelectedColumns()
        Dim builder = StandIn.NewDA()
        builder.BuildDA("SELECT r.ID, r.Note, t.Name FROM SOS_CR r JOIN SOS_CT t ON t.CT_ID = r.CT_ID", DA.DataAdapterType.Custom)
        Dim model = Output(builder, "Models", "SosCr.cs")
        Assert.Contains("public string Note ", model)
        Assert.Contains("public string Name ", model)
        Assert.DoesNotContain("CT_ID", model)
        Assert.Contains("SosCrController", Output(builder, "Controllers", "SosCrController.cs"))
    End Sub

    <Fact>
    Public Sub BuildDA_TableWithoutKey_ThrowsAndWritesNoFile()
        Dim builder = StandIn.NewDA()
        Assert.ThrowsAny(Of IndexOutOfRangeException)(Sub() builder.BuildDA("NO_KEY", DA.DataAdapterType.Table))
        Assert.Empty(Directory.GetFileSystemEntries(builder.OutputFolder.TrimEnd("\"c)))
    End Sub

    <Fact>
    Public Sub WrongLoginAndMissingTable_RaiseSqlException()
        Assert.Throws(Of SqlException)(Function() StandIn.NewDA("wrong").GetTables())
        Assert.Throws(Of SqlException)(Sub() StandIn.NewDA().BuildDA("MISSING", DA.DataAdapterType.Table))
    End Sub
End Class
