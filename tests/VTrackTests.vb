''' <summary>The jobs of VTrack in ../shared/JOBS.md, each run as a user runs it.</summary>
Public Class VTrackTests
    Implements IClassFixture(Of Jobs)

    ''' <summary>
    ''' VTrack takes a fourth file argument, the log's path, which every run below passes.
    ''' </summary>
    Private Shared ReadOnly Program As String = Jobs.Built("002_VTrack/src", "VTrack")

    <Fact>
    Public Sub NoArgumentsPrintsANotice()
        Dim printed As String = Jobs.Run(Program, Jobs.NewFolder())
        ' Equal rather than Contains: VTrack prints only the notice and a line break, with no
        ' prompt for a key.
        Assert.Equal("No Event argments were passed" & Environment.NewLine, printed)
    End Sub

    <Fact>
    Public Sub OneArgumentIsHelpInAnyCaseOrRejected()
        Dim folder As String = Jobs.NewFolder()
        ' "-Help" in mixed case shows case is ignored, while "help" without the dash below is
        ' rejected.
        Dim help As String = Jobs.Run(Program, folder, "-Help")
        Assert.StartsWith("Welcome to the help file", help)
        ' The help's command line ends with the log path and then the optional -v.
        Assert.Contains("[OutPutLogFilePathAndName] -v", help)
        Assert.Contains("The command you entered Is Not valid, use the -help switch for help", Jobs.Run(Program, folder, "help"))
    End Sub

    <Fact>
    Public Sub AWrongArgumentCountIsRejected()
        ' Three file arguments make a full run for TimeToTrackUPS, but VTrack rejects them because
        ' it also needs the log path.
        Dim printed As String = Jobs.Run(Program, Jobs.NewFolder(), "input.txt", "out.xml", "out.csv")
        Assert.Contains("The command you entered is not valid, use the -help switch for help", printed)
    End Sub

    <Fact>
    Public Sub TracksAListQuietly()
        Dim folder As String = Jobs.NewFolder("T" & Jobs.Delivered, Jobs.InTransit, Jobs.DeliveredUnsigned, Jobs.Unknown, "")
        Dim printed As String = Jobs.Run(Program, folder, "input.txt", "out.xml", "out.csv", "out.log")
        ' The service listens on the whole localhost:18086 prefix, so it answers the
        ' /ups.app/xml/Track path that VTrack prints and posts to.
        Assert.Contains("The Tracking URL is: http://localhost:18086/ups.app/xml/Track", printed)
        Jobs.AssertTracked(folder, printed)
        ' Unlike TimeToTrackUPS, VTrack reports the ErrorDescription carried in the failure reply.
        Assert.Contains("4: The tracking number:" & Jobs.Unknown & " failed with the error message: No tracking information available", printed)
        ' The delivered shipment with no SignedForByName still gets a row, with ReceivedBy empty.
        Assert.Equal({Jobs.CsvHeader, Jobs.DeliveredRow, Jobs.InTransitRow,
                      "1Z0A1B2C0100000003,Delivered,20261205,PORTLAND,OR,US,NEXT DAY AIR,2.30,KGS,1,,20261206,101000,PORTLAND,OR,US,,DOCK,,,,,,,,,,,,1,""PO6230"""},
                     File.ReadAllLines(Path.Combine(folder, "out.csv")))
        ' The summary goes to the log named by the fourth argument, so no pattern search is
        ' needed.
        Assert.Contains("The application successfully returned 3 records", File.ReadAllText(Path.Combine(folder, "out.log")))
    End Sub

    <Fact>
    Public Sub ARetriedReplyIsCheckedAndWrittenLikeAFirstOne()
        Dim folder As String = Jobs.NewFolder(Jobs.Delivered)
        Jobs.AssertRetried(folder, Jobs.RunWithTheServiceDownAtFirst(Program, folder, "input.txt", "out.xml", "out.csv", "out.log"))
    End Sub

    <Fact>
    Public Sub TracksWithVerbosity()
        Dim folder As String = Jobs.NewFolder("T" & Jobs.InTransit)
        ' Here -v comes fifth, after the four file names.
        Dim printed As String = Jobs.Run(Program, folder, "input.txt", "out.xml", "out.csv", "out.log", "-v")
        Jobs.AssertVerbose(printed)
    End Sub

    <Fact>
    Public Sub AMissingInputFileWritesNothing()
        Dim folder As String = Jobs.NewFolder()
        Dim printed As String = Jobs.Run(Program, folder, "missing.txt", "out.xml", "out.csv", "out.log")
        Jobs.AssertNothingWritten(folder, printed)
        ' The missing-file notice reaches the named log as well as the console.
        Assert.Contains("could not be found", File.ReadAllText(Path.Combine(folder, "out.log")))
    End Sub

    <Fact>
    Public Sub ASecondRunAppendsTheCsvAndRecreatesTheXml()
        Dim folder As String = Jobs.NewFolder(Jobs.InTransit)
        ' Two runs in one folder must give the same appended CSV and single-reply XML as in
        ' TimeToTrackUPS.
        Jobs.Run(Program, folder, "input.txt", "out.xml", "out.csv", "out.log")
        Jobs.Run(Program, folder, "input.txt", "out.xml", "out.csv", "out.log")
        Jobs.AssertAppendedAndRecreated(folder)
    End Sub
End Class
