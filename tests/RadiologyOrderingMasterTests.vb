Imports System.Text.RegularExpressions
Imports Microsoft.Playwright
Imports Npgsql
Imports Xunit

' Drives the Radiology Ordering Master page in Chromium on the site that ./run.sh test starts.
Public Class RadiologyOrderingMasterTests
    Implements IAsyncLifetime

    ''' <summary>
    ''' Base URL of the site, which SITE_URL can override. Page paths are appended with no leading
    ''' slash, so the value must end with "/".
    ''' </summary>
    Private Shared ReadOnly Site As String = If(Environment.GetEnvironmentVariable("SITE_URL"), "http://127.0.0.1:8088/")
    ''' <summary>
    ''' Climbs four folders up from the test binaries to the site's src folder, where the upload
    ''' tests look for the saved image files.
    ''' </summary>
    Private Shared ReadOnly SiteRoot As String = IO.Path.GetFullPath(IO.Path.Combine(AppContext.BaseDirectory, "../../../../src"))
    ''' <summary>
    ''' Three x,y click points on the image canvas. The page is expected to show the same string in
    ''' txtCoords and in the image map's coords.
    ''' </summary>
    Private Const Coords As String = "10,10,120,20,60,100"
    ''' <summary>
    ''' A fresh type code per test instance, "T" plus eight hex digits, so that tests sharing one
    ''' database never collide on prc_code.
    ''' </summary>
    Private ReadOnly RadType As String = "T" & Guid.NewGuid().ToString("N").Substring(0, 8)
    Private _playwright As IPlaywright
    Private _browser As IBrowser
    Private Page As IPage

    ''' <summary>
    ''' Before each test, this launches Chromium from a fixed path with the sandbox and background
    ''' services turned off, and opens the one page that every helper drives.
    ''' </summary>
    Public Async Function InitializeAsync() As Task Implements IAsyncLifetime.InitializeAsync
        _playwright = Await Playwright.CreateAsync()
        _browser = Await _playwright.Chromium.LaunchAsync(New BrowserTypeLaunchOptions With {.ExecutablePath = "/usr/bin/chromium",
            .Args = {"--no-sandbox", "--disable-gpu", "--disable-background-networking", "--disable-component-update", "--disable-sync"}})
        Page = Await _browser.NewPageAsync()
    End Function

    ''' <summary>
    ''' Closing the browser also ends its pages, and the Playwright driver is disposed after that.
    ''' </summary>
    Public Async Function DisposeAsync() As Task Implements IAsyncLifetime.DisposeAsync
        Await _browser.CloseAsync()
        _playwright.Dispose()
    End Function

    Private Shared Function Sql(text As String, ParamArray values() As Object) As Object
        Using con As New NpgsqlConnection("Host=127.0.0.1;Port=54329;Database=cas;Username=postgres")
            con.Open()
            Dim cmd As New NpgsqlCommand(text, con)
            For i = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("p" & i, values(i))
            Next
            Return cmd.ExecuteScalar()
        End Using
    End Function

    ''' <summary>
    ''' Opening the page without a session lands on the sign-in page. After signing in, ReturnUrl
    ''' brings the browser back, which the URL wait confirms.
    ''' </summary>
    Private Async Function SignIn() As Task
        Await Page.GotoAsync(Site & "EMR/RadiologyOrderingMaster.aspx")
        Await Page.FillAsync("#txtUserCode", "admin")
        Await Page.ClickAsync("#btnLogin")
        Await Page.WaitForURLAsync("**/EMR/RadiologyOrderingMaster.aspx")
    End Function

    ' Runs an action that posts the page back and waits until the page has taken the answer.
    Private Async Function Post(action As Func(Of Task)) As Task
        ' Starts listening for the POST response before the action runs, so a fast reply cannot be
        ' missed.
        Await Page.RunAndWaitForResponseAsync(action, Function(r) r.Request.Method = "POST")
        ' The partial update is applied only after the response arrives, so the helper also waits
        ' until the request manager reports no postback in progress.
        Await Page.WaitForFunctionAsync("() => window.Sys && !Sys.WebForms.PageRequestManager.getInstance().get_isInAsyncPostBack()")
    End Function

    Private Function Click(selector As String) As Task
        Return Post(Function() Page.ClickAsync(selector))
    End Function

    ''' <summary>
    ''' Pressing Tab moves focus out of the field, so the change is committed and the postback that
    ''' Post waits for can happen.
    ''' </summary>
    Private Function Type(selector As String, value As String) As Task
        Return Post(Async Function()
                        Await Page.FillAsync(selector, value)
                        Await Page.PressAsync(selector, "Tab")
                    End Function)
    End Function

    ''' <summary>
    ''' Only rows that contain a link are counted, so row 0 is the first view row. The command is
    ''' the link in that row with the given text.
    ''' </summary>
    Private Function Command(row As Integer, name As String) As Task
        Return Post(Function() Page.Locator("#tblViews tr:has(a)").Nth(row).GetByText(name).ClickAsync())
    End Function

    ''' <summary>
    ''' Filling the three entry fields does not post back; only the add button does, through Click.
    ''' </summary>
    Private Async Function AddRow(view As String, position As String, procedure As String) As Task
        Await Page.FillAsync("#RptrRadDetailsEntry_txtRadOrganDetails", view)
        Await Page.SelectOptionAsync("#RptrRadDetailsEntry_optOrganSpec", position)
        Await Page.FillAsync("#RptrRadDetailsEntry_txtRadProcedure", procedure)
        Await Click("[name$=btnAddItem]")
    End Function

    ''' <summary>
    ''' Screenshots a 200 by 150 region of the page to get a real PNG of known width. It uploads
    ''' that image under the given name and waits for the full navigation that btAdd causes.
    ''' </summary>
    Private Async Function Upload(name As String) As Task
        Dim png = Await Page.ScreenshotAsync(New PageScreenshotOptions With {.Clip = New Clip With {.Width = 200, .Height = 150}})
        Await Page.SetInputFilesAsync("#ImageUpload", New FilePayload With {.Name = name, .MimeType = "image/png", .Buffer = png})
        Await Page.RunAndWaitForNavigationAsync(Function() Page.ClickAsync("#btAdd"))
    End Function

    ''' <summary>
    ''' Clicks each x,y pair relative to the canvas corner. With "10,10,120,20,60,100", that is
    ''' (10,10), then (120,20), then (60,100).
    ''' </summary>
    Private Async Function Mark() As Task
        Dim p = Coords.Split(","c)
        For i = 0 To p.Length - 1 Step 2
            Await Page.ClickAsync("#canvasImgRadimage", New PageClickOptions With {.Position = New Position With {.X = p(i), .Y = p(i + 1)}})
        Next
    End Function

    ''' <summary>
    ''' Fills what a save needs. Type and description each post back, the image is optional, the
    ''' short name is typed without a postback, and one view, Lung PA 71045, becomes row 0.
    ''' </summary>
    Private Async Function FillExam(type As String, image As String) As Task
        Await Me.Type("#txtRadType", type)
        Await Me.Type("#txtRadDesc", "Chest")
        If image <> "" Then Await Upload(image)
        Await Page.FillAsync("#txtRadShortName", "CH")
        Await AddRow("Lung", "PA", "71045")
    End Function

    ''' <summary>
    ''' Empties the message box first, so that text left by an earlier step cannot satisfy the
    ''' check. The assertion then retries until the text matches or the wait times out.
    ''' </summary>
    Private Async Function ExpectMessage(action As Func(Of Task), message As String) As Task
        Await Page.EvalOnSelectorAsync("#divMessage", "e => e.textContent = ''")
        Await action()
        Await Expect("#divMessage").ToHaveTextAsync(message)
    End Function

    Private Function Expect(selector As String) As ILocatorAssertions
        Return Assertions.Expect(Page.Locator(selector))
    End Function

    ''' <summary>
    ''' Counts only rows with class view.
    ''' </summary>
    Private Function Rows() As ILocatorAssertions
        Return Assertions.Expect(Page.Locator("#tblViews tr.view"))
    End Function

    <Fact>
    Public Async Function OpensOnlyForASignedInUser() As Task
        Await Page.GotoAsync(Site & "EMR/RadiologyOrderingMaster.aspx")
        Await Assertions.Expect(Page).ToHaveURLAsync(New Regex("/Login\.aspx\?ReturnUrl="))
        Await Page.ClickAsync("#btnLogin")
        Await Expect("#lblError").ToHaveTextAsync("Enter a user code")
        Await Page.FillAsync("#txtUserCode", "admin")
        Await Page.ClickAsync("#btnLogin")
        Await Page.WaitForURLAsync("**/EMR/RadiologyOrderingMaster.aspx")
        Await Expect("#txtRadType").ToBeVisibleAsync()
        Await Rows().ToHaveCountAsync(0)
    End Function

    <Fact>
    Public Async Function ChoosingATypeShowsItsImageAndClearsTheForm() As Task
        Sql("INSERT INTO radiology_type VALUES (@p0, @p0, 'body.png')", RadType)
        Await SignIn()
        Await Page.FillAsync("#txtRadShortName", "old")
        Await Type("#txtRadType", RadType)
        Await Expect("#ImgRadimage").ToHaveAttributeAsync("src", "../Images\RadiologyImg\body.png")
        Await Expect("#txtRadShortName").ToHaveValueAsync("")
    End Function

    <Fact>
    Public Async Function UploadsAnImageByFtpAndShowsIt() As Task
        Await SignIn()
        Dim name = RadType & ".png"
        Await Upload(name)
        Await Expect("#ImgRadimage").ToHaveAttributeAsync("src", "..\Documents\Temp\" & name)
        Assert.True(IO.File.Exists(IO.Path.Combine(SiteRoot, "Documents/Temp", name)))
        Assert.True(IO.File.Exists(IO.Path.Combine(SiteRoot, "Images/RadiologyImg", name)))
        Assert.Equal(200, Await Page.EvalOnSelectorAsync(Of Integer)("#ImgRadimage", "i => i.naturalWidth"))
        Await ExpectMessage(Function() Upload("notes.txt"), "Warning: Uploaded file type is not allowed")
    End Function

    <Fact>
    Public Async Function MarksThePositionWithAnImageMap() As Task
        Await SignIn()
        Await Upload(RadType & ".png")
        Await Mark()
        Await Expect("#txtCoords").ToHaveValueAsync(Coords)
        Await Expect("#divMap area").ToHaveAttributeAsync("coords", Coords)
    End Function

    <Fact>
    Public Async Function AddsViewRowsWithItsChecks() As Task
        Await SignIn()
        Await AddRow("Lung", "PA", "71045")
        Await AddRow("Heart", "PA", "71046")
        Await Rows().ToHaveCountAsync(2)
        Await ExpectMessage(Function() AddRow("", "AP", "71047"), "Warning: View cannot be blank")
        Await ExpectMessage(Function() AddRow("Rib", "AP", ""), "Warning: CPT description cannot be blank")
        Await ExpectMessage(Function() AddRow("'", "AP", "71047"), "Warning: Enter valid view")
        Await ExpectMessage(Function() AddRow("Lung", "PA", "71048"), "Warning: View already added")
        Await Rows().ToHaveCountAsync(2)
    End Function

    <Fact>
    Public Async Function EditStoresTheChangeInPlace() As Task
        Await SignIn()
        Await AddRow("Lung", "PA", "71045")
        Await AddRow("Heart", "AP", "71046")
        Await Command(0, "Edit")
        Await Expect("#RptrRadDetailsEntry_txtRadOrganDetails").ToHaveValueAsync("Lung")
        Await Expect("#RptrRadDetailsEntry_txtRadProcedure").ToHaveValueAsync("71045")
        Await Page.FillAsync("#RptrRadDetailsEntry_txtRadProcedure", "71047")
        Await Click("[name$=btnAddItem]")
        Await Rows().ToHaveCountAsync(2)
        Await Assertions.Expect(Page.Locator("#tblViews tr.view").First).ToContainTextAsync("71047")
    End Function

    <Fact>
    Public Async Function RemovedRowIsShownRemovedAndNotSaved() As Task
        Await SignIn()
        Await FillExam(RadType, "")
        Await AddRow("Heart", "AP", "71046")
        Await Command(1, "Delete")
        Await Expect("#tblViews tr.removed").ToContainTextAsync("Heart")
        Await ExpectMessage(Function() Click("#btnRadDetSave"), "Info: Data Saved")
        Await Type("#txtRadType", RadType)
        Await Type("#txtRadDesc", "Chest")
        Await Rows().ToHaveCountAsync(1)
        Await Rows().ToContainTextAsync("Lung")
    End Function

    <Fact>
    Public Async Function RemovingARowThenEditingTheRowBeforeIt() As Task
        Await SignIn()
        Await AddRow("Lung", "PA", "71045")
        Await AddRow("Heart", "AP", "71046")
        Await Command(1, "Delete")
        Await Command(0, "Edit")
        Await Expect("#RptrRadDetailsEntry_txtRadOrganDetails").ToHaveValueAsync("Lung")
    End Function

    <Fact>
    Public Async Function RemovingTwoRowsRefusesTheSecondWhereAnOrderExists() As Task
        Sql("INSERT INTO radiology_type VALUES (@p0, @p0, NULL)", RadType)
        Dim pe = Sql("INSERT INTO radiology_exam (prc_code, pe_desc, pec_alias, pec_status) VALUES (@p0, 'Chest', 'CH', 'Y') RETURNING pe_code", RadType)
        Sql("INSERT INTO radiology_view VALUES (@p0, 1, 'Lung', 'PA', '71045', 1, 'N'), (@p0, 2, 'Heart', 'AP', '71046', 1, 'N')", pe)
        Sql("INSERT INTO radiology_order VALUES (@p0, '71046')", pe)
        Await SignIn()
        Await Type("#txtRadType", RadType)
        Await Type("#txtRadDesc", "Chest")
        Await Command(0, "Delete")
        Await Expect("#tblViews tr.removed").ToContainTextAsync("Lung")
        Await ExpectMessage(Function() Command(1, "Delete"), "Warning: Cannot remove, Transaction exist")
        Await Rows().ToContainTextAsync("Heart")
    End Function

    <Fact>
    Public Async Function ClearEmptiesTheEntryRow() As Task
        Await SignIn()
        Await Page.FillAsync("#RptrRadDetailsEntry_txtRadOrganDetails", "Lung")
        Await Page.FillAsync("#RptrRadDetailsEntry_txtRadProcedure", "71045")
        Await Click("[name$=btnClearRow]")
        Await Expect("#RptrRadDetailsEntry_txtRadOrganDetails").ToHaveValueAsync("")
        Await Expect("#RptrRadDetailsEntry_txtRadProcedure").ToHaveValueAsync("")
    End Function

    <Fact>
    Public Async Function SaveNeedsTypeDescriptionShortNameAndAView() As Task
        Await SignIn()
        Await ExpectMessage(Function() Click("#btnRadDetSave"), "Warning: Please select a radiology type")
        Await Type("#txtRadType", RadType)
        Await ExpectMessage(Function() Click("#btnRadDetSave"), "Warning: Please enter a organ name")
        Await Type("#txtRadDesc", "Chest")
        Await ExpectMessage(Function() Click("#btnRadDetSave"), "Warning: Please enter a short name")
        Await Page.FillAsync("#txtRadShortName", "CH")
        Await ExpectMessage(Function() Click("#btnRadDetSave"), "Warning: Please add Organ details")
    End Function

    <Fact>
    Public Async Function SavesTheExamAndLoadsItAgain() As Task
        Await SignIn()
        Await FillExam(RadType, RadType & ".png")
        Await Mark()
        Await Page.SelectOptionAsync("#optRadStatus", "N")
        Await AddRow("Heart", "AP", "71046")
        Await Click("#btnRadDetSave")
        Await Click("#btnYes")
        Await Expect("#divMessage").ToHaveTextAsync("Info: Data Saved")
        Await Expect("#txtRadDesc").ToHaveValueAsync("")
        Await Rows().ToHaveCountAsync(0)
        Await Type("#txtRadType", RadType)
        Await Type("#txtRadDesc", "Chest")
        Await Rows().ToHaveCountAsync(2)
        Await Expect("#txtRadShortName").ToHaveValueAsync("CH")
        Await Expect("#optRadStatus").ToHaveValueAsync("N")
        Await Expect("#ImgRadimage").ToHaveAttributeAsync("src", "../Images\RadiologyImg\" & RadType & ".png")
        Await Expect("#txtCoords").ToHaveValueAsync(Coords)
        Await Expect("#divMap area").ToHaveAttributeAsync("coords", Coords)
    End Function

    <Fact>
    Public Async Function ChangingTheImageClearsOtherMarksOrIsRefusedWhereAnOrderExists() As Task
        Dim ordered = RadType & "o"
        For Each t In {RadType, ordered}
            Sql("INSERT INTO radiology_type VALUES (@p0, @p0, 'old.png')", t)
            Sql("INSERT INTO radiology_exam (prc_code, pe_desc, pec_coordinate) VALUES (@p0, 'Skull', @p1)", t, Coords)
        Next
        Sql("INSERT INTO radiology_order SELECT pe_code, '70250' FROM radiology_exam WHERE prc_code = @p0", ordered)
        Await SignIn()
        Await FillExam(RadType, RadType & ".png")
        Await Click("#btnRadDetSave")
        Await Expect("#divconfirmation").ToHaveTextAsync("Image changed, All the marked positions will clear. Do you want to continue?")
        Await ExpectMessage(Function() Click("#btnYes"), "Info: Data Saved")
        Assert.Equal("0", CStr(Sql("SELECT pec_coordinate FROM radiology_exam WHERE prc_code = @p0 AND pe_desc = 'Skull'", RadType)))
        Assert.Equal(RadType & ".png", CStr(Sql("SELECT prc_imagename FROM radiology_type WHERE prc_code = @p0", RadType)))
        Await FillExam(ordered, ordered & ".png")
        Await ExpectMessage(Function() Click("#btnRadDetSave"), "Warning: Transaction exist, Cannot change image")
    End Function

    <Fact>
    Public Async Function NewClearsTheFormAndCloseClosesThePage() As Task
        Await SignIn()
        Await Type("#txtRadType", RadType)
        Await Page.FillAsync("#txtRadShortName", "CH")
        Await AddRow("Lung", "PA", "71045")
        Await Click("#btnRadDetNew")
        Await Expect("#txtRadType").ToHaveValueAsync("")
        Await Expect("#txtRadShortName").ToHaveValueAsync("")
        Await Rows().ToHaveCountAsync(0)
        Dim popup = Await Page.RunAndWaitForPopupAsync(Function() Page.EvaluateAsync("window.open(location.href)"))
        Dim closed As New TaskCompletionSource()
        AddHandler popup.Close, Sub(s, e) closed.TrySetResult()
        Await popup.ClickAsync("#btnRadDetClose")
        Await closed.Task.WaitAsync(TimeSpan.FromSeconds(10))
    End Function
End Class
