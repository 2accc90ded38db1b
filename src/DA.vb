' Generates ASP.NET Core MVC C# source files from the schema of a SQL Server query: an entity
' model, a controller, four Razor views, a per-table Entity Framework Core context part and a
' master context. BuildDA is the entry point. It reads the result schema through GetTableSchema
' with key info, then hands that DataTable to each builder. Every builder takes the entity name
' from the first schema row's BaseTableName and the key from the first IsKey row, then writes
' under OutputFolder. listToContext persists across BuildDA calls on one instance, so the master
' context lists every table built so far; OutputFolder should be set before building.
Imports System.Text
Imports System.IO
Imports System.Data.SqlClient

Public Class DA
    ''' <summary>
    ''' Table means BuildDA's Query is a bare table name that gets wrapped in SELECT *; Custom means
    ''' the query text is run as given.
    ''' </summary>
    Public Enum DataAdapterType
        Table
        Custom
    End Enum
    Private IsCustom As Boolean
    Private _customQuery As String
    Private _server As String
    Private _className As String
    ''' <summary>
    ''' Server, Database, UserID and Password are read by GetConnString on every connection, so a
    ''' change takes effect on the next query.
    ''' </summary>
    Public Property Server() As String
        Get
            Return _server
        End Get
        Set(ByVal value As String)
            _server = value
        End Set
    End Property
    Private _database As String
    Public Property Database() As String
        Get
            Return _database
        End Get
        Set(ByVal value As String)
            _database = value
        End Set
    End Property
    Private _userid As String
    Public Property UserID() As String
        Get
            Return _userid
        End Get
        Set(ByVal value As String)
            _userid = value
        End Set
    End Property
    Private _password As String
    Public Property Password() As String
        Get
            Return _password
        End Get
        Set(ByVal value As String)
            _password = value
        End Set
    End Property
    Private _outputFolder As String
    Public Property OutputFolder() As String
        Get
            Return _outputFolder
        End Get
        Set(ByVal value As String)
            ' Ensures the folder ends in a backslash so later concatenations such as "Models" form
            ' a subfolder path; e.g. "C:\out" becomes "C:\out\". An empty value becomes "\".
            If Right(value, 1) <> "\" Then value += "\"
            _outputFolder = value
        End Set
    End Property
    ''' <summary>
    ''' Used as the root namespace of all generated code, as the prefix of the generated context
    ''' class (e.g. EF7TestDBContext) and as the master context file name.
    ''' </summary>
    Private _appName As String = "EF7Test"
    Public Property AppName() As String
        Get
            Return _appName
        End Get
        Set(ByVal value As String)
            _appName = value
        End Set
    End Property
    ''' <summary>
    ''' Camel-backed names of every table whose context part has been generated on this instance,
    ''' without duplicates; BuildMasterDBContext emits one OnModelCreating call per entry.
    ''' </summary>
    Private listToContext As New List(Of String)
    ''' <summary>
    ''' Returns a one-column "name" table of the user tables (xtype 'u') among the three listed
    ''' names, sorted by name; the table is empty when none of them exist.
    ''' </summary>
    Public Function GetTables() As DataTable
        Dim Query As String = "select name from sysobjects where xtype='u' and name in ('SOS_CT', 'SOS_CR', 'SOS_EQ') ORDER BY name"
        Return GetData(Query).Tables(0)
    End Function
    ''' <summary>
    ''' CommandBehavior.KeyInfo makes the schema table carry IsKey, BaseTableName and
    ''' BaseColumnName, which every builder relies on. The result has one row per result column, and
    ''' the returned DataTable remains usable after the connection is disposed in Finally.
    ''' </summary>
    Public Function GetTableSchema(ByVal Query As String) As DataTable
        Dim sqlConnection As SqlConnection = New SqlConnection(GetConnString())
        sqlConnection.Open()
        Try
            Dim sqlQuery As SqlCommand = New SqlCommand(Query, sqlConnection)
            Dim myDataReader As SqlDataReader = sqlQuery.ExecuteReader(CommandBehavior.KeyInfo)
            Return myDataReader.GetSchemaTable()
        Finally
            sqlConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Builds a SQL Server authentication connection string by plain concatenation of the four
    ''' connection properties.
    ''' </summary>
    Private Function GetConnString() As String
        Return "Data Source=" + _server + ";Initial Catalog=" + _database + ";Persist Security Info=True;User ID=" + _userid + ";Password=" + _password + ";"
    End Function
    ''' <summary>
    ''' SqlDataAdapter.Fill opens and closes the connection itself, so no explicit Open is needed;
    ''' each result set becomes one table in the DataSet.
    ''' </summary>
    Private Function GetData(ByVal Query As String) As DataSet
        Dim sqlConnection As SqlConnection = New SqlConnection(GetConnString())
        Dim myDataAdapter As SqlDataAdapter = New SqlDataAdapter(Query, sqlConnection)
        Dim Data As DataSet = New DataSet()
        myDataAdapter.Fill(Data)
        sqlConnection.Dispose()
        Return Data
    End Function
    ''' <summary>
    ''' Order matters: BuildDBContext adds the table to listToContext before BuildMasterDBContext
    ''' rewrites the master file. For a Table request, "SOS_CT" becomes "SELECT * FROM SOS_CT". The
    ''' schema must have at least one row and at least one key column, because the builders index
    ''' Rows(0) and Select("IsKey = 1")(0), which throws on an empty result.
    ''' </summary>
    Public Sub BuildDA(ByVal Query As String, ByVal AdapterType As DataAdapterType, Optional ClassName As String = Nothing)
        If ClassName Is Nothing Then ClassName = Query
        If AdapterType = DataAdapterType.Table Then
            IsCustom = False
            Query = "SELECT * FROM " + Query
        Else
            _customQuery = Query
            IsCustom = True
        End If
        ' For a custom query, file and class names come from the first column's BaseTableName, so
        ' a join is named after the table of its first column.
        Dim Data As DataTable = GetTableSchema(Query)
        BuildModels(Data)
        BuildControllers(Data)
        BuildViews(Data)
        BuildDBContext(Data)
        BuildMasterDBContext()
    End Sub
    ''' <summary>
    ''' Each view builder writes one file into Views\&lt;Entity&gt;\, creating the folder if needed.
    ''' </summary>
    Private Sub BuildViews(ByVal TableData As DataTable)
        BuildIndexView(TableData)
        BuildCreateView(TableData)
        BuildEditView(TableData)
        BuildDetailsView(TableData)
    End Sub
    ''' <summary>
    ''' Emits a controller with paged Index, Create, Edit, Details and a POST-only Delete, all
    ''' working on the context's DbSet named after the entity. Key parameters are int? and named
    ''' exactly like the key property, so the route values from the Index view's links and form bind
    ''' to them.
    ''' </summary>
    Private Sub BuildControllers(ByVal TableData As DataTable)
        Dim str As StringBuilder = New StringBuilder()
        Dim TableName = camelBack(TableData.Rows(0).Item("BaseTableName").ToString())
        Dim tblName As String = TableName
        ' Only the first key column is used, so a composite key yields actions that match on its
        ' first column alone.
        Dim pkey As String = camelBack(TableData.Select("IsKey = 1")(0).Item("BaseColumnName"))
        str.AppendLine("using System;")
        str.AppendLine("using System.Collections.Generic;")
        str.AppendLine("using System.Linq;")
        str.AppendLine("using System.Threading.Tasks;")
        str.AppendLine("using Microsoft.AspNetCore.Mvc;")
        str.AppendLine("using Microsoft.EntityFrameworkCore;")
        str.AppendLine("using " + AppName + ".Models;")
        str.AppendLine("")
        str.AppendLine("namespace " + AppName + ".Controllers")
        str.AppendLine("{")
        str.AppendLine("    public class " + TableName + "Controller : Controller")
        str.AppendLine("    {")
        str.AppendLine("        private " + AppName + "DBContext db;")
        str.AppendLine("")
        str.AppendLine("        public " + TableName + "Controller(" + AppName + "DBContext context)")
        str.AppendLine("        {")
        str.AppendLine("            db = context;")
        str.AppendLine("        }")
        str.AppendLine("")
        str.AppendLine("        public IActionResult Index(int? pageNumber)")
        str.AppendLine("        {")
        str.AppendLine("            if (pageNumber == null)")
        str.AppendLine("            {")
        str.AppendLine("                pageNumber = 1;")
        str.AppendLine("            }")
        str.AppendLine("")
        ' Generated paging: with 12 rows, PageCount is Ceiling(12 / 5) = 3, and pageNumber 2
        ' orders by the key, skips 5 and takes 5.
        str.AppendLine("            int numberOfObjectsPerPage = 5;")
        str.AppendLine("            ViewBag.PageNumber = pageNumber;")
        str.AppendLine("            var pages = Math.Ceiling((Convert.ToDecimal(db." + TableName + ".Count()) / numberOfObjectsPerPage));")
        str.AppendLine("            ViewBag.PageCount = pages;")
        str.AppendLine("")
        str.AppendLine("            var queryResultPage = db." + TableName)
        str.AppendLine("              .OrderBy(" + TableName + " => " + TableName + "." + pkey + ")")
        str.AppendLine("              .Skip(numberOfObjectsPerPage * Convert.ToInt32(pageNumber - 1))")
        str.AppendLine("              .Take(numberOfObjectsPerPage);")
        str.AppendLine("")
        str.AppendLine("            return View(queryResultPage);")
        str.AppendLine("        }")
        str.AppendLine("")
        str.AppendLine("        public IActionResult Create()")
        str.AppendLine("        {")
        str.AppendLine("            return View();")
        str.AppendLine("        }")
        str.AppendLine("")
        str.AppendLine("        [HttpPost]")
        str.AppendLine("        [ValidateAntiForgeryToken]")
        ' tblName equals TableName, so the generated parameter and locals share the entity type's
        ' name; C# resolves db.X to the DbSet and the lone identifier to the local.
        str.AppendLine("        public IActionResult Create(" + TableName + " " + tblName + ")")
        str.AppendLine("        {")
        str.AppendLine("            if (ModelState.IsValid)")
        str.AppendLine("            {")
        str.AppendLine("                db." + TableName + ".Add(" + tblName + ");")
        str.AppendLine("                db.SaveChanges();")
        str.AppendLine("                return RedirectToAction(""Index"");")
        str.AppendLine("            }")
        str.AppendLine("            return View(" + tblName + ");")
        str.AppendLine("        }")
        str.AppendLine("")
        str.AppendLine("        public IActionResult Edit(int? " + pkey + ")")
        str.AppendLine("        {")
        str.AppendLine("            if (" + pkey + " == null)")
        str.AppendLine("            {")
        str.AppendLine("                return new StatusCodeResult(404);")
        str.AppendLine("            }")
        ' Inside the lambda, b.<key> is the entity property and the bare <key> is the action
        ' parameter, because the parameter was given the property's name.
        str.AppendLine("            " + TableName + " " + tblName + " = db." + TableName + ".SingleOrDefault(b => b." + pkey + " == " + pkey + ");")
        str.AppendLine("            if (" + tblName + " == null)")
        str.AppendLine("            {")
        str.AppendLine("                return NotFound();")
        str.AppendLine("            }")
        str.AppendLine("            return View(" + tblName + ");")
        str.AppendLine("")
        str.AppendLine("        }")
        str.AppendLine("")
        str.AppendLine("        [HttpPost]")
        str.AppendLine("        [ValidateAntiForgeryToken]")
        str.AppendLine("        public IActionResult Edit(" + TableName + " " + tblName + ")")
        str.AppendLine("        {")
        str.AppendLine("            if (ModelState.IsValid)")
        str.AppendLine("            {")
        ' Marking the bound entity Modified makes SaveChanges update every mapped column of the
        ' row with the posted key, which is why the Edit view posts the key in a hidden field.
        str.AppendLine("                db.Entry(" + tblName + ").State = EntityState.Modified;")
        str.AppendLine("                db.SaveChanges();")
        str.AppendLine("                return RedirectToAction(""Index"");")
        str.AppendLine("            }")
        str.AppendLine("            return View(" + tblName + ");")
        str.AppendLine("")
        str.AppendLine("        }")
        str.AppendLine("")
        str.AppendLine("        public IActionResult Details(int? " + pkey + ")")
        str.AppendLine("        {")
        str.AppendLine("            if (" + pkey + " == null)")
        str.AppendLine("            {")
        str.AppendLine("                return new StatusCodeResult(404);")
        str.AppendLine("            }")
        str.AppendLine("            " + TableName + " " + tblName + " = db." + TableName + ".SingleOrDefault(b => b." + pkey + " == " + pkey + ");")
        str.AppendLine("            if (" + tblName + " == null)")
        str.AppendLine("            {")
        str.AppendLine("                return NotFound();")
        str.AppendLine("            }")
        str.AppendLine("            return View(" + tblName + ");")
        str.AppendLine("")
        str.AppendLine("        }")
        str.AppendLine("")
        str.AppendLine("        [HttpPost]")
        str.AppendLine("        [ValidateAntiForgeryToken]")
        ' pageNumber lets a caller return to the same Index page after deleting; when it is
        ' absent, the redirect goes to Index, which falls back to page 1.
        str.AppendLine("        public IActionResult Delete(int? " + pkey + ", int? pageNumber)")
        str.AppendLine("        {")
        str.AppendLine("            if (" + pkey + " == null)")
        str.AppendLine("            {")
        str.AppendLine("                return new StatusCodeResult(404);")
        str.AppendLine("            }")
        str.AppendLine("            " + TableName + " " + tblName + " = db." + TableName + ".SingleOrDefault(b => b." + pkey + " == " + pkey + ");")
        str.AppendLine("            if (" + tblName + " == null)")
        str.AppendLine("            {")
        str.AppendLine("                return NotFound();")
        str.AppendLine("            }")
        str.AppendLine("            db." + TableName + ".Remove(" + tblName + ");")
        str.AppendLine("            db.SaveChanges();")
        str.AppendLine("            if (pageNumber != null)")
        str.AppendLine("            { ")
        str.AppendLine("            return RedirectToAction(""Index"", new { pageNumber });")
        str.AppendLine("            }")
        str.AppendLine("            return RedirectToAction(""Index"");")
        str.AppendLine("        }")
        str.AppendLine("    }")
        str.AppendLine("")
        str.AppendLine("}")
        ' StreamWriter replaces any existing file of the same name, so rerunning a build
        ' overwrites earlier output.
        If Directory.Exists(_outputFolder + "Controllers") = False Then Directory.CreateDirectory(_outputFolder + "Controllers")
        Dim Controller As TextWriter = New StreamWriter(_outputFolder + "Controllers\" + TableName + "Controller.cs")
        Controller.Write(str.ToString())
        Controller.Close()

        Return
    End Sub
    ''' <summary>
    ''' The key is always emitted as a non-nullable int whatever its SQL type. Other columns map by
    ''' their .NET DataType to nullable string, DateTime, int, decimal or Boolean; any other type,
    ''' such as System.Int64, becomes object.
    ''' </summary>
    Private Sub BuildModels(ByVal TableData As DataTable)
        Dim str As StringBuilder = New StringBuilder()
        Dim TableName As String = camelBack(TableData.Rows(0).Item("BaseTableName").ToString())
        str.AppendLine("using System;")
        str.AppendLine("using System.Collections.Generic;")
        str.AppendLine("")
        str.AppendLine("namespace " + AppName + ".Models")
        str.AppendLine("{")
        str.AppendLine("    public partial class " + TableName)
        str.AppendLine("    {")
        str.AppendLine("")
        Dim Row As DataRow = TableData.Select("IsKey = 1")(0)
        If Row IsNot Nothing Then str.AppendLine("        public int " & camelBack(Row("BaseColumnName")) & " { get; set; }")

        ' Row is reused as the loop variable, and the key row is excluded by the IsKey = 0 filter.
        For Each Row In TableData.Select("IsKey = 0")
            Dim datatype As String = Row("DataType").ToString()

            Select Case datatype
                Case "System.String"
                    str.AppendLine("        public string " & camelBack(Row("BaseColumnName")) & " { get; set; }")
                Case "System.DateTime"
                    str.AppendLine("        public DateTime? " & camelBack(Row("BaseColumnName")) & " { get; set; }")
                Case "System.Int32"
                    str.AppendLine("        public int? " & camelBack(Row("BaseColumnName")) & " { get; set; }")
                Case "System.Decimal"
                    str.AppendLine("        public decimal? " & camelBack(Row("BaseColumnName")) & " { get; set; }")
                Case "System.Boolean"
                    str.AppendLine("        public Boolean? " & camelBack(Row("BaseColumnName")) & " { get; set; }")
                Case Else
                    str.AppendLine("        public object " & camelBack(Row("BaseColumnName")) & " { get; set; }")
            End Select
        Next
        str.AppendLine("")
        str.AppendLine("    }")
        str.AppendLine("}")
        If Directory.Exists(_outputFolder + "Models") = False Then Directory.CreateDirectory(_outputFolder + "Models")
        Dim Model As TextWriter = New StreamWriter(_outputFolder + "Models\" + TableName + ".cs")
        Model.Write(str.ToString())
        Model.Close()
    End Sub
    ''' <summary>
    ''' Writes the partial half of the context that owns OnModelCreating; the per-table files
    ''' declare the private OnModelCreating&lt;Entity&gt; methods and DbSets it relies on. The file
    ''' is rewritten on each BuildDA call with every table built so far on this instance.
    ''' </summary>
    Private Sub BuildMasterDBContext()
        Dim str As StringBuilder = New StringBuilder()
        str.AppendLine("using Microsoft.EntityFrameworkCore;")
        str.AppendLine("using Microsoft.EntityFrameworkCore.Metadata;")
        str.AppendLine("")
        str.AppendLine("namespace " + AppName + ".Models")
        str.AppendLine("{")
        str.AppendLine("    public partial class " + AppName + "DBContext : DbContext")
        str.AppendLine("    {")
        str.AppendLine("        //protected override void OnConfiguring(DbContextOptionsBuilder options)")
        str.AppendLine("        //{")
        str.AppendLine("        //    options.UseSqlServer(@""Server=<ServerName>;Database=<DatabaseName>;Trusted_Connection=True;"");")
        str.AppendLine("        //}")
        str.AppendLine("")
        str.AppendLine("        protected override void OnModelCreating(ModelBuilder modelBuilder)")
        str.AppendLine("        {")
        ' With SOS_CT and SOS_EQ built, this emits OnModelCreatingSosCt(modelBuilder); and
        ' OnModelCreatingSosEq(modelBuilder);.
        For Each TableName In listToContext
            str.AppendLine("            OnModelCreating" + TableName + "(modelBuilder);")
        Next
        str.AppendLine("        }")
        str.AppendLine("")
        str.AppendLine("    }")
        str.AppendLine("}")
        If Directory.Exists(_outputFolder + "Models") = False Then Directory.CreateDirectory(_outputFolder + "Models")
        Dim Model As TextWriter = New StreamWriter(_outputFolder + "Models\" + AppName + "Context.cs")
        Model.Write(str.ToString())
        Model.Close()
    End Sub
    ''' <summary>
    ''' Writes one partial part of the shared context class for this table, mapping camel-backed C#
    ''' names back to the original SQL table and column names, plus a DbSet property. The file name
    ''' is &lt;Entity&gt;Context.cs, e.g. SosCtContext.cs.
    ''' </summary>
    Private Sub BuildDBContext(ByVal TableData As DataTable)

        Dim str As StringBuilder = New StringBuilder()
        Dim TableName = camelBack(TableData.Rows(0).Item("BaseTableName").ToString())
        ' The raw name is kept for ToTable because camelBack strips underscores and changes case,
        ' so the entity name alone would not match the SQL table.
        Dim SQLTable As String = TableData.Rows(0).Item("BaseTableName").ToString()
        str.AppendLine("using Microsoft.EntityFrameworkCore;")
        str.AppendLine("using Microsoft.EntityFrameworkCore.Metadata;")
        str.AppendLine("")
        str.AppendLine("namespace " + AppName + ".Models")
        str.AppendLine("{")
        str.AppendLine("    public partial class " + AppName + "DBContext : DbContext")
        str.AppendLine("    {")
        str.AppendLine("")
        ' The Contains check keeps a rebuild of the same table from producing a duplicate
        ' OnModelCreating call in the master context.
        If Not listToContext.Contains(TableName) Then listToContext.Add(TableName)
        str.AppendLine("        private void OnModelCreating" + TableName + "(ModelBuilder modelBuilder)")
        str.AppendLine("        {")
        str.AppendLine("            modelBuilder.Entity<" + TableName + ">(entity =>")
        str.AppendLine("            {")
        str.AppendLine("				entity.ToTable(""" + SQLTable + """);")
        Dim Row As DataRow = TableData.Select("IsKey = 1")(0)
        If Row IsNot Nothing Then
            str.AppendLine("                //Primary Key")
            str.AppendLine("				entity.HasKey(e => e." & camelBack(Row("BaseColumnName")) & ");")
            str.AppendLine("				entity.Property(e => e." & camelBack(Row("BaseColumnName")) & ").HasColumnName(""" & Row.Item("BaseColumnName") & """);")
        End If

        For Each Row In TableData.Select("IsKey = 0")
            str.AppendLine("                entity.Property(e => e." & camelBack(Row("BaseColumnName")) & ")")
            ' Append leaves the statement open; each case below either chains a further call on a
            ' new line or closes the statement with a semicolon.
            str.Append("                    .HasColumnName(""" & Row("BaseColumnName") & """)")
            Dim datatype As String = Row("DataType").ToString()
            Select Case datatype
                Case "System.String"
                    str.AppendLine("")
                    ' ColumnSize from the schema becomes the maximum length, e.g. a varchar(50)
                    ' column gives HasMaxLength(50).
                    str.AppendLine("                    .HasMaxLength(" + Row("ColumnSize").ToString() & ");")
                Case "System.DateTime"
                    str.AppendLine("")
                    str.AppendLine("                    .HasColumnType(""datetime"");")
                Case "System.Decimal"
                    str.AppendLine("")
                    str.AppendLine("                    .HasColumnType(""decimal"");")
                ' Int32, Boolean and other types get only the column name mapping.
                Case Else
                    str.AppendLine(";")
            End Select
        Next
        str.AppendLine("            });")
        str.AppendLine("")
        str.AppendLine("        }")
        str.AppendLine("")
        str.AppendLine("        public virtual DbSet<" + TableName + "> " + TableName + " { get; set; }")
        str.AppendLine("")
        str.AppendLine("    }")
        str.AppendLine("}")
        If Directory.Exists(_outputFolder + "Models") = False Then Directory.CreateDirectory(_outputFolder + "Models")
        Dim Model As TextWriter = New StreamWriter(_outputFolder + "Models\" & TableName + "Context.cs")
        Model.Write(str.ToString())
        Model.Close()
    End Sub

    ''' <summary>
    ''' Writes the paged list view: a header row of raw column names, one row per item with the key
    ''' in a hidden field, Edit/Details links, a Delete form and page links driven by the
    ''' controller's ViewBag.PageNumber and PageCount.
    ''' </summary>
    Private Sub BuildIndexView(ByVal TableData As DataTable)
        Dim str As StringBuilder = New StringBuilder()
        Dim TableName = camelBack(TableData.Rows(0).Item("BaseTableName").ToString())
        Dim pkey As String = camelBack(TableData.Select("IsKey = 1")(0).Item("BaseColumnName"))

        str.AppendLine("@model IEnumerable<" + AppName + ".Models." + TableName + ">")
        str.AppendLine("")
        str.AppendLine("@{")
        str.AppendLine("    ViewBag.Title = ""Title"";")
        str.AppendLine("}")
        str.AppendLine("")
        str.AppendLine("<h2>Title</h2>")
        str.AppendLine("")
        str.AppendLine("<p>")
        str.AppendLine("    <a asp-controller=""" + TableName + """ asp-action=""Create"">Create New</a>")
        str.AppendLine("</p>")
        str.AppendLine("")
        str.AppendLine("<table class=""table"">")
        str.AppendLine("")
        str.AppendLine("        <tr>")
        str.AppendLine("            <td>")
        str.AppendLine("            </td>")
        ' Headers use the raw SQL column name, e.g. ORDER_ID, while the cells below use the
        ' camel-backed property name.
        For Each Row In TableData.Select("IsKey = 0")
            str.AppendLine("            <td>")
            str.AppendLine("                <p>" & Row("BaseColumnName").ToString() & "</p>")
            str.AppendLine("            </td>")
        Next
        str.AppendLine("            <td>")
        str.AppendLine("            </td>")
        str.AppendLine("        </tr>")
        str.AppendLine("    @foreach (var item in Model)")
        str.AppendLine("    {")
        str.AppendLine("        <tr>")
        str.AppendLine("            <td>")
        str.AppendLine("                @Html.HiddenFor(modelItem => item." + pkey + ")")
        str.AppendLine("            </td>")


        For Each Row In TableData.Select("IsKey = 0")
            str.AppendLine("            <td>")
            str.AppendLine("                @Html.DisplayFor(modelItem => item." & camelBack(Row("BaseColumnName").ToString()) & ")")
            str.AppendLine("            </td>")
        Next

        str.AppendLine("            <td>")
        str.AppendLine("                <p>")
        ' The route value is named after the key property, matching the key parameter of the
        ' controller's Edit and Details actions.
        str.AppendLine("                    @Html.ActionLink(""Edit"", ""Edit"", new { " + pkey + " = item." + pkey + " }) |")
        str.AppendLine("                    @Html.ActionLink(""Details"", ""Details"", new { " + pkey + " = item." + pkey + " }) |")
        ' Delete is a POST form because the generated Delete action accepts only HttpPost with
        ' antiforgery validation, and the form tag helper adds the antiforgery token for POST
        ' forms. It sends only the key, so the controller redirects to page 1.
        str.AppendLine("                    <form asp-action=""Delete"" asp-route-" + pkey + "=""@item." + pkey + """ method=""post"" style=""display:inline""><input type=""submit"" value=""Delete"" class=""btn btn-link"" /></form>")
        str.AppendLine("                </p>")
        str.AppendLine("            </td>")
        str.AppendLine("        </tr>")
        str.AppendLine("    }")
        str.AppendLine("</table>")
        str.AppendLine("<a href=""/" + TableName + "/Index?pageNumber=1"">1</a>")
        ' Writes page links in a window of five pages on each side of the current page. Page 1 is
        ' always written just above, so a start at or below zero jumps to 2. When the window's
        ' upper end is reached, pg jumps to PageCount so the last page is linked. Once pg reaches
        ' PageCount, it is pushed past the loop bound to stop; a pg past PageCount, such as the 2
        ' of a single page, stops it at once. For example, with PageNumber 1 and PageCount 3, pg
        ' starts at -4, becomes 2, then 3, then 7, giving the links 1, 2 and 3.
        str.AppendLine("@for (var pg = (ViewBag.PageNumber - 5); pg <= (ViewBag.PageNumber + 5); pg++)")
        str.AppendLine("{")
        str.AppendLine("    if (pg <= 0) { pg = 2; }")
        str.AppendLine("    if (pg >= (ViewBag.PageNumber + 5)) { pg = ViewBag.PageCount; }")
        str.AppendLine("    if (pg > ViewBag.PageCount) { break; }")
        str.AppendLine("    if (pg == ViewBag.PageNumber)")
        str.AppendLine("    {")
        str.AppendLine("        @ViewBag.PageNumber")
        str.AppendLine("    }")
        str.AppendLine("    else")
        str.AppendLine("    {")
        str.AppendLine("        <a href=""/" + TableName + "/Index?pageNumber=@pg"">@pg</a>")
        str.AppendLine("    }")
        str.AppendLine("    if (pg >= ViewBag.PageCount) { pg = (ViewBag.PageNumber + 6); }")
        str.AppendLine("}")

        ' The views share the per-entity folder; whichever builder runs first creates it.
        If Directory.Exists(_outputFolder + "Views\" + TableName) = False Then Directory.CreateDirectory(_outputFolder + "Views\" + TableName)
        Dim View As TextWriter = New StreamWriter(_outputFolder + "Views\" & TableName & "\Index.cshtml")
        View.Write(str.ToString())
        View.Close()

        Return
    End Sub
    ''' <summary>
    ''' Writes the edit form; the key goes in a hidden input so the POST Edit action receives it and
    ''' can update the right row.
    ''' </summary>
    Private Sub BuildEditView(ByVal TableData As DataTable)
        Dim str As StringBuilder = New StringBuilder()
        Dim TableName = camelBack(TableData.Rows(0).Item("BaseTableName").ToString())
        Dim pkey As String = camelBack(TableData.Select("IsKey = 1")(0).Item("BaseColumnName"))

        str.AppendLine("@model " + AppName + ".Models." + TableName)
        str.AppendLine("")
        str.AppendLine("@{")
        str.AppendLine("    ViewBag.Title = ""Title"";")
        str.AppendLine("}")
        str.AppendLine("")
        str.AppendLine("<h2>@ViewData[""Title""]</h2>")
        str.AppendLine("")
        str.AppendLine("<form asp-controller=""" & TableName & """ asp-action=""Edit"" method=""post"" class=""form-horizontal"" role=""form"">")
        str.AppendLine("    <div class=""form-horizontal"">")
        str.AppendLine("        <div asp-validation-summary=""ValidationSummary.All"" class=""text-danger""></div>")
        str.AppendLine("		<div class=""form-group"">")
        str.AppendLine("			<input hidden asp-for=""" & pkey & """ />")
        For Each Row In TableData.Select("IsKey = 0")
            str.AppendLine("			<label asp-for=""" & camelBack(Row("BaseColumnName").ToString()) & """ class=""col-md-2 control-label""></label>")
            str.AppendLine("			<div class=""col-md-10"">")
            str.AppendLine("				<input asp-for=""" & camelBack(Row("BaseColumnName").ToString()) & """ class=""form-control"" />")
            str.AppendLine("				<span asp-validation-for=""" & camelBack(Row("BaseColumnName").ToString()) & """ class=""text-danger""></span>")
            str.AppendLine("			</div>")
        Next
        str.AppendLine("		</div>")
        str.AppendLine("		<div class=""form-group"">")
        str.AppendLine("			<div class=""col-md-offset-2 col-md-10"">")
        str.AppendLine("				<input type=""submit"" value=""Save"" class=""btn btn-default"" />")
        str.AppendLine("			</div>")
        str.AppendLine("		</div>")
        str.AppendLine("    </div>")
        str.AppendLine("</form>")

        If Directory.Exists(_outputFolder + "Views\" + TableName) = False Then Directory.CreateDirectory(_outputFolder + "Views\" + TableName)
        Dim View As TextWriter = New StreamWriter(_outputFolder + "Views\" & TableName & "\Edit.cshtml")
        View.Write(str.ToString())
        View.Close()

        Return
    End Sub
    ''' <summary>
    ''' Writes the create form with inputs for non-key columns only, so the bound model's key keeps
    ''' the int default of 0.
    ''' </summary>
    Private Sub BuildCreateView(ByVal TableData As DataTable)
        Dim str As StringBuilder = New StringBuilder()
        Dim TableName = camelBack(TableData.Rows(0).Item("BaseTableName").ToString())
        str.AppendLine("@model " + AppName + ".Models." + TableName)
        str.AppendLine("")
        str.AppendLine("@{")
        str.AppendLine("    ViewBag.Title = ""Title"";")
        str.AppendLine("}")
        str.AppendLine("")
        str.AppendLine("<h2>@ViewData[""Title""]</h2>")
        str.AppendLine("")
        str.AppendLine("<form asp-controller=""" & TableName & """ asp-action=""Create"" method=""post"" class=""form-horizontal"" role=""form"">")
        str.AppendLine("    <div class=""form-horizontal"">")
        str.AppendLine("        <div asp-validation-summary=""ValidationSummary.All"" class=""text-danger""></div>")
        str.AppendLine("        <div class=""form-group"">")
        For Each Row In TableData.Select("IsKey = 0")
            str.AppendLine("            <label asp-for=""" & camelBack(Row("BaseColumnName").ToString()) & """ class=""col-md-2 control-label""></label>")
            str.AppendLine("            <div class=""col-md-10"">")
            str.AppendLine("                <input asp-for=""" & camelBack(Row("BaseColumnName").ToString()) & """ class=""form-control"" />")
            str.AppendLine("                <span asp-validation-for=""" & camelBack(Row("BaseColumnName").ToString()) & """ class=""text-danger""></span>")
            str.AppendLine("            </div>")
        Next
        str.AppendLine("        </div>")
        str.AppendLine("        <div class=""form-group"">")
        str.AppendLine("            <div class=""col-md-offset-2 col-md-10"">")
        str.AppendLine("                <input type=""submit"" value=""Create"" class=""btn btn-default"" />")
        str.AppendLine("            </div>")
        str.AppendLine("        </div>")
        str.AppendLine("    </div>")
        str.AppendLine("</form>")

        If Directory.Exists(_outputFolder + "Views\" + TableName) = False Then Directory.CreateDirectory(_outputFolder + "Views\" + TableName)
        Dim View As TextWriter = New StreamWriter(_outputFolder + "Views\" & TableName & "\Create.cshtml")
        View.Write(str.ToString())
        View.Close()

        Return
    End Sub
    Private Sub BuildDetailsView(ByVal TableData As DataTable)
        Dim str As StringBuilder = New StringBuilder()
        Dim TableName = camelBack(TableData.Rows(0).Item("BaseTableName").ToString())

        str.AppendLine("@model " + AppName + ".Models." + TableName)
        str.AppendLine("@{")
        str.AppendLine("    ViewBag.Title = ""Title"";")
        str.AppendLine("}")
        str.AppendLine("")
        str.AppendLine("<h2>@ViewData[""Title""]</h2>")
        str.AppendLine("")
        str.AppendLine("<form asp-controller=""" & TableName & """ class=""form-horizontal"" role=""form"">")
        str.AppendLine("    <div class=""form-horizontal"">")
        str.AppendLine("        <div class=""form-group"">")
        str.AppendLine("            <div class=""col-md-10"">")
        For Each Row In TableData.Select("IsKey = 0")
            str.AppendLine("                <label asp-for=""" & camelBack(Row("BaseColumnName").ToString()) & """ class=""col-md-2 control-label""></label>")
            str.AppendLine("                <span class=""form-control"">@Model." + camelBack(Row("BaseColumnName").ToString()) & "</span>")
        Next
        str.AppendLine("            </div>")
        str.AppendLine("        </div>")
        str.AppendLine("    </div>")
        str.AppendLine("</form>")
        If Directory.Exists(_outputFolder + "Views\" + TableName) = False Then Directory.CreateDirectory(_outputFolder + "Views\" + TableName)
        Dim View As TextWriter = New StreamWriter(_outputFolder + "Views\" & TableName & "\Details.cshtml")
        View.Write(str.ToString())
        View.Close()

        Return
    End Sub
    ''' <summary>
    ''' Converts a SQL name to a C# identifier. The first character and each character after an
    ''' underscore are uppercased, all others lowercased, then underscores are removed. For example,
    ''' "SOS_CT" becomes "sos_ct", then "Sos_Ct", then "SosCt". A leading underscore is dropped, so
    ''' "_id" gives "Id". An empty string returns an empty string.
    ''' </summary>
    Private Function camelBack(ByVal stringToConvert As String) As String
        Dim result As String = ""
        Dim isUpper As Boolean = True
        ' Lowercasing first means existing capitals are lost; "OrderID" becomes "Orderid", not
        ' "OrderID".
        Dim lStr As String = stringToConvert.ToLower()

        For i As Integer = 0 To lStr.Length - 1
            Dim ch As String = lStr(i)
            If isUpper Then
                result += ch.ToUpper()
                isUpper = False
            Else
                result += ch
            End If
            ' The flag is set after the underscore itself has been appended, so it affects the
            ' next character; consecutive underscores pass the flag along until a non-underscore
            ' character takes it.
            If ch = "_" Then isUpper = True
        Next

        Return result.Replace("_", "")
    End Function
End Class
