' One test at a time, because a retry test stops the stand-in that all of them use.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts the built programs as a user does, with dotnet and their dll, in a fresh folder with
''' standard input closed, and the UPS stand-in once for the test classes that use it.
''' </summary>
Public Class Jobs
    Implements IDisposable

    Public Const Delivered As String = "1Z0A1B2C0300000001"
    Public Const InTransit As String = "1Z0A1B2C0200000002"
    Public Const DeliveredUnsigned As String = "1Z0A1B2C0100000003"
    Public Const Unknown As String = "1Z0A1B2C0900000009"
    Public Const CsvHeader As String = "~TrackingNumber,Status,ShipDate,ShipToCity,ShipToStateProv,ShipToCountry,ServiceLevelDescription,PackageWeight,WeightMeasure,NumberOfPackagesInShipment,NextScheduledDelivery,DeliveredDate,DeliveredTime,DeliveredToCity,DeliveredToStateProv,DeliveredToCountry,ReceivedBy,DeliveredLocation,CustomerName,CustomerAttentionName,CustomerAddress1,CustomerAddress2,CustomerAddress3,CustomerPolDiv3,CustomerPostalCode,CODStatus,CODControlNumber,CODAmount,CODCurrencyType,Number of reference numbers,Reference Numbers:"
    Public Const DeliveredRow As String = "1Z0A1B2C0300000001,Delivered,20261201,DENVER,CO,US,GROUND,5.00,LBS,1,,20261204,143000,AURORA,CO,US,JONES,FRONT DOOR,,,,,,,,,,,,2,""PO4471,INV8820"""
    Public Const InTransitRow As String = "1Z0A1B2C0200000002,In Transit,20261210,AUSTIN,TX,US,2ND DAY AIR,12.50,LBS,1,,,,,,,,,,,,,,,,,,,,1,""PO5102"""

    Private Shared ReadOnly Root As New DirectoryInfo(Path.Combine(AppContext.BaseDirectory, "..", "..", "..", ".."))
    Private Shared ReadOnly Configuration As String = New DirectoryInfo(AppContext.BaseDirectory).Parent.Name
    Private Shared standIn As Process
    Private Shared users As Integer

    Public Sub New()
        SyncLock GetType(Jobs)
            users += 1
            If standIn Is Nothing Then StartStandIn()
        End SyncLock
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        SyncLock GetType(Jobs)
            users -= 1
            If users = 0 Then
                standIn.Kill()
                standIn.WaitForExit()
                standIn = Nothing
            End If
        End SyncLock
    End Sub

    Public Shared Function Built(folder As String, name As String) As String
        Return Path.Combine(Root.FullName, folder, "bin", Configuration, "net10.0", name & ".dll")
    End Function

    Public Shared Function NewFolder(ParamArray inputLines() As String) As String
        Dim folder As String = Directory.CreateTempSubdirectory("ups-job-").FullName
        File.WriteAllLines(Path.Combine(folder, "input.txt"), inputLines)
        Return folder
    End Function

    ''' <summary>Runs the program to its end and returns what it printed.</summary>
    Public Shared Function Run(dll As String, folder As String, ParamArray args() As String) As String
        Dim program As Process = Start(dll, folder, args)
        Dim printed As String = program.StandardOutput.ReadToEnd()
        program.WaitForExit()
        Return printed
    End Function

    ''' <summary>Runs the program with the stand-in down until its first post has failed, so that the reply comes on a retry.</summary>
    Public Shared Function RunWithTheServiceDownAtFirst(dll As String, folder As String, ParamArray args() As String) As String
        Dim program As Process
        Dim printed As String = ""
        SyncLock GetType(Jobs)
            standIn.Kill()
            standIn.WaitForExit()
            program = Start(dll, folder, args)
            Dim line As String
            Do
                line = program.StandardOutput.ReadLine()
                printed &= line & Environment.NewLine
            Loop Until line Is Nothing OrElse line = "The UPS call failed, we will try three more times"
            StartStandIn()
        End SyncLock
        printed &= program.StandardOutput.ReadToEnd()
        program.WaitForExit()
        Return printed
    End Function

    ''' <summary>After a quiet run on the three shipments, the unknown number and a blank line: three successes, each reply indented.</summary>
    Public Shared Sub AssertTracked(folder As String, printed As String)
        Assert.Contains("1: The tracking number:" & Delivered & " processed successfully", printed)
        Assert.Contains("2: The tracking number:" & InTransit & " processed successfully", printed)
        Assert.Contains("3: The tracking number:" & DeliveredUnsigned & " processed successfully", printed)
        Assert.DoesNotContain("Access Request XML is:", printed)
        Assert.Contains("5: The tracking number: failed with the error message: ", printed)
        Assert.Contains("The application processed 5 records", printed)
        Assert.Contains("The application successfully returned 3 records", printed)
        Dim xml As String = File.ReadAllText(Path.Combine(folder, "out.xml"))
        Assert.Equal(3, xml.Split("<TrackResponse>").Length - 1)
        Assert.Contains(Environment.NewLine & "    <Response>" & Environment.NewLine & "        <ResponseStatusCode>1<", xml)
    End Sub

    ''' <summary>After a run on the delivered number whose reply came on a retry: a success with its CSV row.</summary>
    Public Shared Sub AssertRetried(folder As String, printed As String)
        Assert.Contains("1: The tracking number:" & Delivered & " processed successfully", printed)
        Assert.Contains("The application successfully returned 1 records", printed)
        Assert.Equal({CsvHeader, DeliveredRow}, File.ReadAllLines(Path.Combine(folder, "out.csv")))
    End Sub

    Public Shared Sub AssertVerbose(printed As String)
        Assert.Contains("Removing the leading 'T', the new tracking number is " & InTransit, printed)
        Assert.Contains("Access Request XML is: <?xml", printed)
        Assert.Contains("Response XML is: <TrackResponse>", printed)
        Assert.Contains("1: The tracking number:" & InTransit & " processed successfully", printed)
    End Sub

    Public Shared Sub AssertNothingWritten(folder As String, printed As String)
        Assert.Contains("The file you specified as an inputFile could not be found, be sure to include the complete file path.", printed)
        Assert.Contains("The application processed 0 records", printed)
        Assert.Contains("The application successfully returned 0 records", printed)
        Assert.False(File.Exists(Path.Combine(folder, "out.xml")))
        Assert.False(File.Exists(Path.Combine(folder, "out.csv")))
    End Sub

    ''' <summary>After two runs on the in-transit number: one header and two rows, one reply.</summary>
    Public Shared Sub AssertAppendedAndRecreated(folder As String)
        Assert.Equal({CsvHeader, InTransitRow, InTransitRow}, File.ReadAllLines(Path.Combine(folder, "out.csv")))
        Assert.Equal(1, File.ReadAllText(Path.Combine(folder, "out.xml")).Split("<TrackResponse>").Length - 1)
    End Sub

    Private Shared Sub StartStandIn()
        standIn = Start(Built("stubs/UPSTrack", "UPSTrack"), AppContext.BaseDirectory)
        standIn.StandardOutput.ReadLine() ' its first line says that it listens
    End Sub

    Private Shared Function Start(dll As String, folder As String, ParamArray args() As String) As Process
        Dim info As New ProcessStartInfo("dotnet") With {.WorkingDirectory = folder, .RedirectStandardInput = True, .RedirectStandardOutput = True}
        info.ArgumentList.Add(dll)
        For Each arg As String In args
            info.ArgumentList.Add(arg)
        Next
        Dim program As Process = Process.Start(info)
        program.StandardInput.Close()
        Return program
    End Function
End Class
