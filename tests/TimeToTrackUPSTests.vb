''' <summary>The jobs of TimeToTrackUPS in ../shared/JOBS.md, each run as a user runs it.</summary>
Public Class TimeToTrackUPSTests
    Implements IClassFixture(Of Jobs)

    ''' <summary>
    ''' Built finds the dll under this project's bin folder, in the same build configuration as the
    ''' tests and for net10.0. Each test then starts it with dotnet in its own temporary folder.
    ''' </summary>
    Private Shared ReadOnly Program As String = Jobs.Built("001_TimeToTrackUPS/src", "TimeToTrackUPS")

    ''' <summary>
    ''' The tests don't fix the log's file name, so it is found by its .log extension. Single fails
    ''' the test if the folder holds no log or more than one.
    ''' </summary>
    Private Shared Function LogOf(folder As String) As String
        Return File.ReadAllText(Directory.GetFiles(folder, "*.log").Single())
    End Function

    <Fact>
    Public Sub NoArgumentsPrintsANoticeAndWaitsForAKey()
        ' NewFolder with no lines still writes an empty input.txt. Standard input is closed, so a
        ' wait for Enter returns at once and the process ends instead of hanging the test.
        Dim printed As String = Jobs.Run(Program, Jobs.NewFolder())
        Assert.Contains("No Event argments were passed", printed)
        ' EndsWith shows that the prompt is the last text printed, with no line break after it.
        Assert.EndsWith("Press enter to exit", printed)
    End Sub

    <Fact>
    Public Sub OneArgumentIsHelpInAnyCaseOrRejected()
        Dim folder As String = Jobs.NewFolder()
        ' "-HELP" in capitals shows that the help switch is matched regardless of case.
        Dim help As String = Jobs.Run(Program, folder, "-HELP")
        Assert.StartsWith("Welcome to the help file", help)
        Assert.Contains("Command Line Format", help)
        ' The same folder serves both calls because neither writes files. This message differs in
        ' capitalisation from the wrong-count one, and each is matched exactly as printed.
        Assert.Contains("The command you entered Is Not valid, use the -help switch for help", Jobs.Run(Program, folder, "-x"))
    End Sub

    <Fact>
    Public Sub AWrongArgumentCountIsRejected()
        Dim printed As String = Jobs.Run(Program, Jobs.NewFolder(), "input.txt", "out.xml")
        Assert.Contains("The command you entered is not valid, use the -help switch for help", printed)
    End Sub

    <Fact>
    Public Sub TracksAListQuietly()
        ' Five lines go in: the delivered number with a leading T for the program to strip, the
        ' in-transit and unsigned-delivery numbers, a number absent from Shipments.xml, and a
        ' blank line. AssertTracked counts all five as processed and three as returned.
        Dim folder As String = Jobs.NewFolder("T" & Jobs.Delivered, Jobs.InTransit, Jobs.DeliveredUnsigned, Jobs.Unknown, "")
        Dim printed As String = Jobs.Run(Program, folder, "input.txt", "out.xml", "out.csv")
        Jobs.AssertTracked(folder, printed)
        ' The status is read from a Shipment element, which a failure reply lacks: no message.
        Assert.Contains("4: The tracking number:" & Jobs.Unknown & " failed with the error message: " & Environment.NewLine, printed)
        ' The delivered shipment with no SignedForByName gets no row, and the log says why.
        Assert.Equal({Jobs.CsvHeader, Jobs.DeliveredRow, Jobs.InTransitRow}, File.ReadAllLines(Path.Combine(folder, "out.csv")))
        Dim log As String = LogOf(folder)
        ' The skipped CSV row appears in the log as a write failure, yet the log's summary still
        ' counts three records returned.
        Assert.Contains("Writing to the CSV file failed, the error message was: ", log)
        Assert.Contains("The application successfully returned 3 records", log)
    End Sub

    <Fact>
    Public Sub ARetriedReplyIsCheckedAndWrittenLikeAFirstOne()
        ' With a single number the run makes one post, which fails with the service down and
        ' succeeds on a retry.
        Dim folder As String = Jobs.NewFolder(Jobs.Delivered)
        Jobs.AssertRetried(folder, Jobs.RunWithTheServiceDownAtFirst(Program, folder, "input.txt", "out.xml", "out.csv"))
    End Sub

    <Fact>
    Public Sub TracksWithVerbosity()
        Dim folder As String = Jobs.NewFolder("T" & Jobs.InTransit)
        ' Here "-v" is the fourth argument, after the input, XML and CSV names.
        Dim printed As String = Jobs.Run(Program, folder, "input.txt", "out.xml", "out.csv", "-v")
        Jobs.AssertVerbose(printed)
    End Sub

    <Fact>
    Public Sub AMissingInputFileWritesNothing()
        Dim folder As String = Jobs.NewFolder()
        Dim printed As String = Jobs.Run(Program, folder, "missing.txt", "out.xml", "out.csv")
        Jobs.AssertNothingWritten(folder, printed)
        Assert.Contains("could not be found", LogOf(folder))
    End Sub

    <Fact>
    Public Sub ASecondRunAppendsTheCsvAndRecreatesTheXml()
        Dim folder As String = Jobs.NewFolder(Jobs.InTransit)
        ' Both runs use the same folder. The CSV must keep the first run's header and row and gain
        ' a second row without a header, while out.xml holds only one reply.
        Jobs.Run(Program, folder, "input.txt", "out.xml", "out.csv")
        Jobs.Run(Program, folder, "input.txt", "out.xml", "out.csv")
        Jobs.AssertAppendedAndRecreated(folder)
    End Sub
End Class
