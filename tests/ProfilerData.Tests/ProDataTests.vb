''' <summary>
''' Runs ProData on a two-DVD export in a temp file and checks the results after RunWorkerCompleted.
''' The DVDs have different collection types and a Divider among the actors, so both the filter and
''' the name joining are tested.
''' </summary>
Public Class ProDataTests

    ''' <summary>
    ''' Extra attributes such as BirthYear, Role and CreditType are ignored; only the first, middle
    ''' and last name attributes are joined.
    ''' </summary>
    Private Const Export As String =
        "<Collection>" &
        "<DVD><ID>1</ID><Title>First</Title><CollectionType>Owned</CollectionType>" &
        "<Actors><Actor FirstName=""Jane"" MiddleName=""Q."" LastName=""Doe"" BirthYear=""1950"" Role=""Nurse""/>" &
        "<Divider Caption=""Part 1""/><Actor FirstName=""Ann"" MiddleName="""" LastName=""Lee""/></Actors>" &
        "<Credits><Credit FirstName=""John"" MiddleName="""" LastName=""Roe"" CreditType=""Direction""/></Credits></DVD>" &
        "<DVD><ID>2</ID><Title>Second</Title><CollectionType>Ordered</CollectionType><Actors/><Credits/></DVD>" &
        "</Collection>"

    ' Loads FileName as the main window does and waits for RunWorkerCompleted.
    Private Shared Function LoadFile(FileName As String, CollectionType As String) As (Data As ProData, Result As RunWorkerCompletedEventArgs, Reached100 As ManualResetEventSlim)
        Dim Data As New ProData
        Dim Done As New TaskCompletionSource(Of RunWorkerCompletedEventArgs)
        Dim Reached100 As New ManualResetEventSlim
        ' Only the 100 percent report sets the flag; with two DVDs the reports are 50 then 100.
        AddHandler Data.ProgressChanged, Sub(s, e) If e.ProgressPercentage = 100 Then Reached100.Set()
        AddHandler Data.RunWorkerCompleted, Sub(s, e) Done.SetResult(e)
        Data.Load(FileName, CollectionType)
        ' Load returns at once, so results may be read only after this wait succeeds.
        Assert.True(Done.Task.Wait(10000))
        Return (Data, Done.Task.Result, Reached100)
    End Function

    Private Shared Function WriteExport() As String
        Dim FileName = Path.GetTempFileName()
        File.WriteAllText(FileName, Export)
        Return FileName
    End Function

    <Fact>
    Public Sub LoadReadsProfilesNamesAndTitles()
        Dim Loaded = LoadFile(WriteExport(), "")

        Assert.Null(Loaded.Result.Error)
        Dim Dict = Loaded.Data.ProfilerDictionary
        Assert.Equal({"1", "2"}, Dict.Keys)
        ' The Divider is skipped and Ann's empty middle name is dropped, giving no double space.
        Assert.Equal({"Jane Q. Doe", "Ann Lee"}, Dict("1").Actors.Select(Function(a) a.FullName))
        Assert.Equal("John Roe", Dict("1").Credits.Single.FullName)
        Assert.Equal({"1:First", "2:Second"}, Loaded.Data.TitleList.Select(Function(t) $"{t.ID}:{t.Title}"))
        ' Progress events may still be on their way from the thread pool.
        Assert.True(Loaded.Reached100.Wait(5000))
    End Sub

    <Fact>
    Public Sub LoadKeepsOnlyTheCollectionType()
        Dim Loaded = LoadFile(WriteExport(), "Ordered")

        ' DVD 1 is Owned and skipped, yet progress still counts both DVDs.
        Assert.Equal({"2"}, Loaded.Data.ProfilerDictionary.Keys)
        Assert.Equal("Second", Loaded.Data.TitleList.Single.Title)
    End Sub

    <Fact>
    Public Sub UnreadableFileReachesRunWorkerCompletedAsError()
        ' The random folder does not exist, so XDocument.Load throws inside the worker instead of
        ' here.
        Dim Loaded = LoadFile(Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString, "missing.xml"), "")

        Assert.NotNull(Loaded.Result.Error)
        ' Both properties keep their initial empty values because the throw comes before they are
        ' assigned.
        Assert.Empty(Loaded.Data.ProfilerDictionary)
        Assert.Empty(Loaded.Data.TitleList)
    End Sub

End Class
