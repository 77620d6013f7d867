Imports System.IO
Imports System.IO.Compression
Imports System.Security.Cryptography
Imports System.Xml.Linq
Imports Microsoft.SqlServer.Dac.Compare
Imports HotfixeadorDeploymentContributor
Imports Xunit

''' <summary>
''' The contributors run inside DacFx, through a schema comparison of two DACPACs as 004's Hotfixeador
''' runs it. The collection keeps these tests apart from others that set the contributor's Shared fields.
''' </summary>
<Collection("HotfixScriptContributor")>
Public Class ContribuidoresTests

    ''' <summary>
    ''' The source is what the script moves toward and the destination is what it starts from. The
    ''' contributor is named by its full type name, and it runs when GenerateScript is called on the
    ''' result, with the arguments string given here.
    ''' </summary>
    Private Shared Function Comparar(origen As String, destino As String, contribuidor As String, Optional argumentos As String = Nothing) As SchemaComparisonResult
        Dim comparacion As New SchemaComparison(New SchemaCompareDacpacEndpoint(origen), New SchemaCompareDacpacEndpoint(destino))
        comparacion.Options.AdditionalDeploymentContributors = contribuidor
        comparacion.Options.AdditionalDeploymentContributorArguments = argumentos
        Return comparacion.Compare()
    End Function

    ''' <summary>
    ''' DacFx creates the contributor itself, so the differences and the mode reach it only through
    ''' Shared fields. This is why the tests sharing this collection must not run at the same time.
    ''' </summary>
    Private Shared Function GenerarHotfix(resultado As SchemaComparisonResult, operar As Boolean) As String
        HotfixScriptContributor.Diferencias = resultado.Differences
        HotfixScriptContributor.Operate = operar
        Try
            Dim script = resultado.GenerateScript("Cliente")
            ' The contributor stores an exception it hits instead of letting it escape through
            ' DacFx, so it is rethrown here to make the test see it.
            If HotfixScriptContributor.ContributorException IsNot Nothing Then Throw HotfixScriptContributor.ContributorException
            Return script.Script
        Finally
            ' Operate is put back to False even when generation throws, so the next caller starts
            ' in plain mode. Diferencias is left as it was.
            HotfixScriptContributor.Operate = False
        End Try
    End Function

    <Fact>
    Public Sub HotfixScriptContributor_EscribeScriptsQueSePuedenRepetir()
        Dim carpeta As String = Dacpacs.CarpetaTemporal()
        Dim destino As String = Dacpacs.Construir(Path.Combine(carpeta, "destino.dacpac"),
            "CREATE TYPE dbo.Codigo FROM varchar(10) NOT NULL",
            "CREATE TYPE dbo.Lista AS TABLE (Id int NOT NULL)",
            "CREATE TABLE dbo.Existente (Id int NOT NULL CONSTRAINT PK_Existente PRIMARY KEY, Cod dbo.Codigo NOT NULL)")
        Dim origen As String = Dacpacs.Construir(Path.Combine(carpeta, "origen.dacpac"),
            "CREATE TYPE dbo.Codigo FROM varchar(20) NOT NULL",
            "CREATE TYPE dbo.Importe FROM decimal(18, 2) NULL",
            "CREATE TYPE dbo.Lista AS TABLE (Id int NOT NULL, Tipo char(1) NOT NULL DEFAULT 'A')",
            "CREATE TABLE dbo.Existente (Id int NOT NULL CONSTRAINT PK_Existente PRIMARY KEY, Cod dbo.Codigo NOT NULL)",
            "CREATE TABLE dbo.Nueva (Id int NOT NULL CONSTRAINT PK_Nueva PRIMARY KEY, Nombre nvarchar(50) NULL, CONSTRAINT FK_Nueva_Existente FOREIGN KEY (Id) REFERENCES dbo.Existente (Id))",
            "CREATE PROCEDURE dbo.DameNueva AS SELECT Id, 'x' AS Txt FROM dbo.Nueva")
        Dim resultado As SchemaComparisonResult = Comparar(origen, destino, "HotfixeadorDeploymentContributor.HotfixScriptContributor")

        ' With Operate False the script is DacFx's own SQLCMD output: :setvar lines, a real DROP
        ' TYPE to change dbo.Codigo, and no existence guards.
        Dim propio As String = GenerarHotfix(resultado, False)
        Assert.Contains(":setvar", propio)
        Assert.Contains("DROP TYPE [dbo].[Codigo]", propio)
        Assert.DoesNotContain("IF NOT EXISTS", propio)

        Dim hotfix As String = GenerarHotfix(resultado, True)
        ' Plain T-SQL for SMO: no SQLCMD lines
        Assert.DoesNotContain(":setvar", hotfix)
        Assert.DoesNotContain(":on error", hotfix)
        Assert.DoesNotContain("$(", hotfix)
        Assert.Contains("ALTER TABLE [dbo].[Nueva] WITH CHECK CHECK CONSTRAINT [FK_Nueva_Existente];", hotfix)
        ' New table; on a database that has the table, each missing column is added
        Assert.Contains("IF NOT EXISTS(SELECT 1 FROM sys.objects WHERE type=N'U' AND name=N'Nueva') BEGIN", hotfix)
        Assert.Contains("IF NOT EXISTS(SELECT 1 FROM sys.columns WHERE object_id=OBJECT_ID('Nueva') AND name ='Nombre') BEGIN", hotfix)
        ' 'NVARCHAR (50)' is how DacFx formats the column type. Here 1 follows it because the
        ' column Nombre is NULL in the source.
        Assert.Contains("EXEC zInsertaCampoTabla 'Nueva','Nombre','NVARCHAR (50)',1,'','',0,1", hotfix)
        ' New procedure, run through EXEC inside the IF
        Assert.Contains("IF NOT EXISTS(SELECT 1 FROM sys.objects WHERE type=N'P' AND name=N'DameNueva') BEGIN", hotfix)
        ' The procedure body goes inside a quoted EXEC string, so its 'x' literal shows up with
        ' doubled quotes.
        Assert.Contains("CREATE PROCEDURE dbo.DameNueva AS SELECT Id, ''x'' AS Txt", hotfix)
        ' New type, and a changed type with no drop, unbind or rebind left of DacFx's
        Assert.Contains("IF NOT EXISTS(SELECT 1 FROM sys.types WHERE name=N'Importe' AND is_table_type=0) BEGIN", hotfix)
        ' dbo.Codigo grows from varchar(10) to varchar(20) and stays NOT NULL.
        Assert.Contains("EXEC ZCambiaTipoDatoTabla 'Codigo','VARCHAR (20)','NOT NULL',0,''", hotfix)
        ' The table type's new column keeps its DEFAULT 'A', with the quotes doubled inside the
        ' string argument.
        Assert.Contains("EXEC ZCambiaTipoDatoTabla 'Lista','[Id] INT NOT NULL,[Tipo] CHAR (1) DEFAULT ''A'' NOT NULL','',0,''", hotfix)
        Assert.DoesNotContain("DROP TYPE", hotfix)
        ' DacFx changes dbo.Existente.Cod to rebind it to the changed type, and none of that is
        ' left in the script.
        Assert.DoesNotContain("ALTER COLUMN", hotfix)
    End Sub

    <Fact>
    Public Sub HotfixScriptContributor_GuardaElErrorQueDacFxSeTraga()
        Dim carpeta As String = Dacpacs.CarpetaTemporal()
        ' The destination is empty, so dbo.Unica is a new table and its primary key goes through
        ' the contributor.
        Dim destino As String = Dacpacs.Construir(Path.Combine(carpeta, "destino.dacpac"))
        ' zCambiaPKTabla only takes FILLFACTOR as a primary key option
        Dim origen As String = Dacpacs.Construir(Path.Combine(carpeta, "origen.dacpac"),
            "CREATE TABLE dbo.Unica (Id int NOT NULL CONSTRAINT PK_Unica PRIMARY KEY WITH (IGNORE_DUP_KEY = ON))")
        Dim resultado As SchemaComparisonResult = Comparar(origen, destino, "HotfixeadorDeploymentContributor.HotfixScriptContributor")

        ' ThrowsAny is used because the exception type is whatever the contributor stored.
        Dim ex As Exception = Assert.ThrowsAny(Of Exception)(Function() GenerarHotfix(resultado, True))
        Assert.Contains("[IgnoreDupKey] no soportado", ex.Message)
    End Sub

    ''' <summary>
    ''' Copies a full DACPAC as one whose standard objects (names starting with one of externos) are external
    ''' references to an Estandar.dacpac that isn't there, as BuildPackage can't build that directly.
    ''' </summary>
    Private Shared Function ConReferenciasExternas(completo As String, destino As String, ParamArray externos As String()) As String
        ' File.Copy throws if destino already exists, and each test builds into a new temporary
        ' folder.
        File.Copy(completo, destino)
        Dim dac As XNamespace = "http://schemas.microsoft.com/sqlserver/dac/Serialization/2012/02"
        ' Matching is by prefix, so "[dbo].[PadreExterno]" also matches child names such as
        ' "[dbo].[PadreExterno].[Id]".
        Dim externo = Function(nombre As String) nombre IsNot Nothing AndAlso externos.Any(Function(x) nombre.StartsWith(x))
        Using zip As ZipArchive = ZipFile.Open(destino, ZipArchiveMode.Update)
            Dim modelo As XDocument, origen As XDocument
            Using s As Stream = zip.GetEntry("model.xml").Open(), o As Stream = zip.GetEntry("Origin.xml").Open()
                modelo = XDocument.Load(s)
                origen = XDocument.Load(o)
            End Using
            ' Removes each external object and everything whose DefiningTable points to an
            ' external table. This also catches objects like PK_PadreExterno, whose name doesn't
            ' start with the table's.
            modelo.Root.Element(dac + "Model").Elements(dac + "Element").Where(Function(e) externo(CStr(e.Attribute("Name"))) OrElse
                e.Elements(dac + "Relationship").Any(Function(r) CStr(r.Attribute("Name")) = "DefiningTable" AndAlso externo(CStr(r.Descendants(dac + "References").First.Attribute("Name"))))).Remove()
            ' References that are left, such as Hijo.Cod's type and the FK's referenced table,
            ' stay in place but are marked as coming from Estandar.dacpac.
            For Each referencia In modelo.Descendants(dac + "References").Where(Function(r) externo(CStr(r.Attribute("Name"))))
                referencia.SetAttributeValue("ExternalSource", "Estandar.dacpac")
            Next
            ' AddFirst puts the Header before Model, and its CustomData declares the package
            ' reference that the ExternalSource attributes name.
            modelo.Root.AddFirst(New XElement(dac + "Header", New XElement(dac + "CustomData", New XAttribute("Category", "Reference"), New XAttribute("Type", "SqlSchema"),
                New XElement(dac + "Metadata", New XAttribute("Name", "FileName"), New XAttribute("Value", "Estandar.dacpac")),
                New XElement(dac + "Metadata", New XAttribute("Name", "LogicalName"), New XAttribute("Value", "Estandar.dacpac")))))
            Dim bytes As Byte()
            Using ms As New MemoryStream
                modelo.Save(ms)
                bytes = ms.ToArray
            End Using
            ' Origin.xml holds the SHA-256 of model.xml. It is recomputed from the exact bytes
            ' written next, so the package still passes its checksum check when DacFx loads it.
            origen.Descendants(dac + "Checksum").First.Value = Convert.ToHexString(SHA256.HashData(bytes))
            Using s As Stream = zip.GetEntry("model.xml").Open(), o As Stream = zip.GetEntry("Origin.xml").Open()
                ' The entry is truncated before writing, otherwise a shorter model would leave the
                ' old trailing bytes behind.
                s.SetLength(0)
                s.Write(bytes, 0, bytes.Length)
                o.SetLength(0)
                origen.Save(o)
            End Using
        End Using
        Return destino
    End Function

    <Fact>
    Public Sub ReferenciasFaltantesContributor_RellenaTipoYTablaReferenciadaDesdeElEstandar()
        Dim carpeta As String = Dacpacs.CarpetaTemporal()
        Dim estandar As String = Dacpacs.Construir(Path.Combine(carpeta, "estandar", "Completo.dacpac"),
            "CREATE TYPE dbo.CodigoExterno FROM varchar(15) NOT NULL",
            "CREATE TABLE dbo.PadreExterno (Id int NOT NULL CONSTRAINT PK_PadreExterno PRIMARY KEY)",
            "CREATE TABLE dbo.Hijo (Id int NOT NULL CONSTRAINT PK_Hijo PRIMARY KEY, Cod dbo.CodigoExterno NOT NULL, PadreId int NULL, Doble AS (Id * 2), CONSTRAINT FK_Hijo_Padre FOREIGN KEY (PadreId) REFERENCES dbo.PadreExterno (Id))")
        Dim cliente As String = ConReferenciasExternas(estandar, Path.Combine(carpeta, "cliente.dacpac"), "[dbo].[CodigoExterno]", "[dbo].[PadreExterno]")
        Dim vacio As String = Dacpacs.Construir(Path.Combine(carpeta, "vacio.dacpac"))

        ' dacPacPath points at the folder of Completo.dacpac, where the contributor looks for the
        ' objects that cliente.dacpac only references.
        Dim resultado As SchemaComparisonResult = Comparar(cliente, vacio, "BriroZo.ReferenciasFaltantesContributor", $"dacPacPath=""{Path.GetDirectoryName(estandar)}""")
        Dim script As String = resultado.GenerateScript("Cliente").Script
        Assert.Contains("[dbo].[CodigoExterno] NOT NULL", script)
        Assert.Contains("REFERENCES [dbo].[PadreExterno] ([Id])", script)
        ' The computed column of Hijo is kept, with the column spacing that DacFx uses in its
        ' script.
        Assert.Contains("[Doble]   AS                    (Id * 2)", script)
    End Sub

End Class
