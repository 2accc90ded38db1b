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
            "CREATE TABLE SOS_CT (ID int PRIMARY KEY, Name nvarchar(50), Opened datetime, Qty int, Amount decimal(10,2), Active bit, Rate float);" &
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
        Dim schema = StandIn.NewDA().GetTableSchema("SELECT ID, Name, Amount FROM SOS_CT")
        Assert.Equal({"SOS_CT|ID|True|System.Int32", "SOS_CT|Name|False|System.String", "SOS_CT|Amount|False|System.Decimal"},
                     schema.Rows.Cast(Of DataRow)().Select(Function(r) String.Join("|", r("BaseTableName"), r("BaseColumnName"), r("IsKey"), r("DataType"))))
    End Sub

    <Fact>
    Public Sub BuildDA_Table_WritesAllEightFilesNamedThroughCamelBack()
        Dim builder = StandIn.NewDA()
        builder.AppName = "Shop"
        builder.BuildDA("SOS_CT", DA.DataAdapterType.Table)
        Dim model = Output(builder, "Models", "SosCt.cs")
        For Each line In {"namespace Shop.Models", "public partial class SosCt", "public int ID ", "public string Name ", "public DateTime? Opened ",
                          "public int? Qty ", "public decimal? Amount ", "public Boolean? Active ", "public object Rate "}
            Assert.Contains(line, model)
        Next
        ' camelBack is applied twice to the DbSet and the table's context file: SosCt gives Sosct.
        Assert.Contains("public virtual DbSet<Sosct> Sosct { get; set; }", Output(builder, "Models", "SosctContext.cs"))
        Assert.Contains("public partial class ShopDBContext : DbContext", Output(builder, "Models", "ShopContext.cs"))
        Assert.Contains("public class SosCtController : Controller", Output(builder, "Controllers", "SosCtController.cs"))
        For Each view In {"Index", "Create", "Edit", "Details"}
            Assert.Contains("Shop.Models.SosCt", Output(builder, "Views", "SosCt", view & ".cshtml"))
        Next
    End Sub

    <Fact>
    Public Sub BuildDA_Custom_NamesFilesAfterTheFirstColumnsTableWithOnlyTheSelectedColumns()
        Dim builder = StandIn.NewDA()
        builder.BuildDA("SELECT r.ID, r.Note, t.Name FROM SOS_CR r JOIN SOS_CT t ON t.ID = r.CT_ID", DA.DataAdapterType.Custom)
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
