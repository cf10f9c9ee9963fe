''' <summary>The control's jobs, run as a browser runs them on the served pages.</summary>
Public Class EzZipCodeTests
    Implements IClassFixture(Of SiteFixture)

    Private ReadOnly site As SiteFixture

    Public Sub New(ByVal site As SiteFixture)
        Me.site = site
    End Sub

    ' The values of the form's fields, a missing one as "-".
    Private Shared Function Form(ByVal html As String) As String
        ' Field finds only inputs with a value and textareas, so "-" marks a field the page did
        ' not render in either form.
        Return String.Join("|", {"ZIP1", "ZIP2", "ADRS1", "ADRS2", "ADRS3", "ADRS4"}.Select(Function(name) If(SiteFixture.Field(html, name), "-")))
    End Function

    <Fact>
    Public Sub ShowsTheForm()
        Dim html As String = site.Fetch("Default.aspx")
        ' Six empty fields joined by "|" give the five separators alone.
        Assert.Equal("|||||", Form(html))
        ' These are the two buttons' postbacks, with target Zip and argument SEL or CLR, which
        ' SiteFixture.Post copies.
        Assert.Contains("value=""検索"" OnClick=""jscript:__doPostBack('Zip','SEL')""", html)
        Assert.Contains("value=""クリア"" OnClick=""jscript:__doPostBack('Zip','CLR')""", html)
    End Sub

    <Fact>
    Public Sub FillsTheAddressFromAZipCode()
        Assert.Equal("100|0001|東京都|千代田区|千代田|", Form(site.Post("Default.aspx", "SEL", "ZIP1=100", "ZIP2=0001")))
        Dim html As String = site.Post("Default.aspx", "SEL", "ZIP1=604", "ZIP2=8001")
        ' When a zip code has more than one district, no ADRS3 input or textarea is found, so it
        ' reads "-".
        Assert.Equal("604|8001|京都府|京都市中京区|-|", Form(html))
        ' Instead, the districts are offered as options in this order.
        Assert.Contains("<option>生洲町</option>" & vbCrLf & "<option>石屋町</option>" & vbCrLf & "<option>材木町</option>", html)
    End Sub

    <Fact>
    Public Sub PicksADistrict()
        ' Picking an option posts ADRS3LB as the argument, and the chosen name then fills ADRS3.
        Assert.Equal("604|8001|京都府|京都市中京区|石屋町|",
                     Form(site.Post("Default.aspx", "ADRS3LB", "ZIP1=604", "ZIP2=8001", "ADRS1=京都府", "ADRS2=京都市中京区", "ADRS3LB=石屋町")))
    End Sub

    <Fact>
    Public Sub FindsTheZipCodeFromAnAddress()
        ' With both zip fields empty and three address parts given, the lookup runs the other way
        ' and fills in the zip code.
        Assert.Equal("100|0001|東京都|千代田区|千代田|",
                     Form(site.Post("Default.aspx", "SEL", "ZIP1=", "ZIP2=", "ADRS1=東京都", "ADRS2=千代田区", "ADRS3=千代田")))
    End Sub

    <Fact>
    Public Sub ClearsTheForm()
        Assert.Equal("|||||",
                     Form(site.Post("Default.aspx", "CLR", "ZIP1=100", "ZIP2=0001", "ADRS1=東京都", "ADRS2=千代田区", "ADRS3=千代田", "ADRS4=1-1")))
    End Sub

    <Fact>
    Public Sub GivesBackWhatWasTypedWhenNothingIsLookedUp()
        ' An unknown zip code finds no row, so every typed value comes back unchanged.
        Assert.Equal("999|9999|東京都|千代田区|千代田|1-1",
                     Form(site.Post("Default.aspx", "SEL", "ZIP1=999", "ZIP2=9999", "ADRS1=東京都", "ADRS2=千代田区", "ADRS3=千代田", "ADRS4=1-1")))
        Dim database As String = Path.Combine(site.Site, "ezcont/data/ezzipcode.mdb")
        ' Moving the file aside makes any query fail; the Finally block puts it back, since the
        ' other tests share the same served site.
        File.Move(database, database & ".aside")
        Try
            ' An address with a part missing runs no query, so the missing file goes unnoticed.
            Assert.Equal("||東京都|千代田区||", Form(site.Post("Default.aspx", "SEL", "ZIP1=", "ZIP2=", "ADRS1=東京都", "ADRS2=千代田区")))
            ' A full zip code does run a query, so the missing file surfaces as a server error
            ' (500) whose page names OleDbException.
            Dim failed As WebException = Assert.Throws(Of WebException)(Function() site.Post("Default.aspx", "SEL", "ZIP1=100", "ZIP2=0001"))
            Assert.Equal(HttpStatusCode.InternalServerError, CType(failed.Response, HttpWebResponse).StatusCode)
            Assert.Contains("OleDbException", New StreamReader(failed.Response.GetResponseStream()).ReadToEnd())
        Finally
            File.Move(database & ".aside", database)
        End Try
    End Sub

    <Fact>
    Public Sub TellsPageCodeOfButtonClicks()
        ' HostPage counts ButtonClicked events: SEL and CLR each raise one.
        Assert.Contains("clicks=1 ", site.Post("Host.aspx", "SEL", "ZIP1=100", "ZIP2=0001"))
        ' After CLR, the six properties read back empty, then Version; the "<" is the closing tag
        ' of the paragraph.
        Assert.Contains("clicks=1 read=||||||EzZipCode Ver1.01<", site.Post("Host.aspx", "CLR"))
        ' Picking from the list raises none.
        Assert.Contains("clicks=0 ", site.Post("Host.aspx", "ADRS3LB", "ADRS3LB=石屋町"))
    End Sub

    <Fact>
    Public Sub ShowsAndReadsBackWhatPageCodeSets()
        ' ?set=1 makes HostPage clear the control and set every property during OnLoad.
        Dim html As String = site.Fetch("Host.aspx?set=1")
        Assert.Equal("060|0001|北海道|札幌市中央区|北一条西|1-1", Form(html))
        ' The same values are read back from the properties when the page renders.
        Assert.Contains("read=060|0001|北海道|札幌市中央区|北一条西|1-1|EzZipCode Ver1.01<", html)
    End Sub
End Class
