' Reads a text file of tracking numbers, posts one XML tracking request per line to a URL from the
' app settings, and writes each successful reply twice: indented into an XML output file and as
' one row of a CSV file. Main checks the argument count, stores the log path and verbosity in
' module fields, then calls processInputFile. processInputFile drives the per-line loop through
' UPS.AccessRequestXmlString, UPS.PostXml, CheckXMLFile, UPS.PrettyXML and ProcessForCSVFile. The
' counters and log path are module-level state shared by every method, so writeLogFile stays
' silent until Main has set _logFileName. The XML output is recreated on each run, while the CSV
' file is appended to and gets its header only when it is created.
Imports System.Text
Imports System.IO
Imports System.Net
Imports System.Xml
Imports System.Threading
Imports System.Configuration

Module Module1

    ''' <summary>
    ''' Set only by a fifth argument of exactly "-v"; consoleLineEntry checks it, so verbose-only
    ''' messages are dropped otherwise.
    ''' </summary>
    Public _consoleVerbosity As Boolean = False
    ''' <summary>
    ''' Captured when the module is first used, before Main's body runs; closeProgram measures
    ''' elapsed time from here, so the 5-second pause before closeProgram is included in the
    ''' reported time.
    ''' </summary>
    Public _startTime As DateTime = DateTime.Now
    Public _endTime As DateTime
    ''' <summary>
    ''' Incremented once per input line before the request is sent, so it also numbers the console
    ''' and log messages starting at 1; a line that needed retries still counts once.
    ''' </summary>
    Public _totalRecordCount As Integer = 0
    ''' <summary>
    ''' Incremented only when CheckXMLFile returns "1", whether on the first try or on a retry.
    ''' </summary>
    Public _totalSuccessfulRecords As Integer = 0
    ''' <summary>
    ''' Empty until Main reads the fourth argument; while it is empty writeLogFile returns at once,
    ''' so log calls on the help and invalid-argument paths write nothing.
    ''' </summary>
    Public _logFileName As String = ""

    ''' <summary>
    ''' Dispatches on argument count: none prints a notice, one is checked for -help, four or five
    ''' run the job, and two, three or more than five are rejected. Arguments are positional: input,
    ''' XML output, CSV output, log file, then an optional verbosity flag.
    ''' </summary>
    Sub Main(sArgs() As String)
        Dim i As Integer
        If sArgs.Length = 0 Then
            Console.WriteLine("No Event argments were passed")
        ElseIf sArgs.Length = 1 Then
            For i = 0 To sArgs.Length - 1
                ' LCase lets -help, -HELP or -Help all match.
                Select Case LCase(sArgs(i))
                    Case "-help"
                        Help.displayHelpText()
                    Case Else
                        Console.WriteLine("The command you entered Is Not valid, use the -help switch for help")
                End Select
            Next
        ElseIf sArgs.Length = 4 Then
            Console.WriteLine("The application was started at:  " & _startTime)
            Console.WriteLine("The input parameters seem correct, no verbosity is selected")
            Dim inputFileName As String = ""
            Dim outPutXMLFileName As String = ""
            Dim outputCSVFileName As String = ""

            ' Position, not content, decides each value, so swapping two paths on the command line
            ' swaps their roles without any error.
            For i = 0 To sArgs.Length - 1
                Select Case i
                    Case 0
                        Console.WriteLine("The input filename = " & sArgs(i))
                        inputFileName = sArgs(i)
                    Case 1
                        Console.WriteLine("The output xml filename = " & sArgs(i))
                        outPutXMLFileName = sArgs(i)
                    Case 2
                        Console.WriteLine("The output csv filename = " & sArgs(i))
                        outputCSVFileName = sArgs(i)
                    Case 3
                        Console.WriteLine("The output log filename = " & sArgs(i))
                        _logFileName = sArgs(i)
                End Select
            Next
            ' Parameters are echoed to the log only after the loop above has set _logFileName; any
            ' earlier log call would have been dropped.
            writeLogFile("The application was started at: " & _startTime)
            writeLogFile("The input parameters seem correct, no verbosity is selected")
            writeLogFile("The input file name was " & inputFileName)
            writeLogFile("The output XML file name was " & outPutXMLFileName)
            writeLogFile("The output CSV file name was " & outputCSVFileName)
            writeLogFile("The output Log file name was " & _logFileName)
            ' Runs the whole batch synchronously; the pause and summary below happen only after
            ' every line is handled or the input is found missing.
            processInputFile(inputFileName, outPutXMLFileName, outputCSVFileName)
            Threading.Thread.Sleep(5000)
            ' closeProgram writes its summary before Main logs completion, so the completion line
            ' is the last log entry.
            closeProgram()
        ElseIf sArgs.Length = 5 Then
            ' Unlike the four-argument branch, this one does not print the start time to the
            ' console, though it still logs it below.
            Console.WriteLine("The input parameters seem correct, console verbosity has been engaged")
            Dim inputFileName As String = ""
            Dim outPutXMLFileName As String = ""
            Dim outputCSVFileName As String = ""

            For i = 0 To sArgs.Length - 1
                Select Case i
                    Case 0
                        Console.WriteLine("The input filename = " & sArgs(i))
                        inputFileName = sArgs(i)
                    Case 1
                        Console.WriteLine("The output xml filename = " & sArgs(i))
                        outPutXMLFileName = sArgs(i)
                    Case 2
                        Console.WriteLine("The output csv filename = " & sArgs(i))
                        outputCSVFileName = sArgs(i)
                    Case 3
                        Console.WriteLine("The output log filename = " & sArgs(i))
                        _logFileName = sArgs(i)
                    Case 4
                        ' The match is case-sensitive. "-V" or any
                        ' other fifth argument is accepted silently and leaves verbosity off.
                        If sArgs(i) = "-v" Then
                            Console.WriteLine("Console verbosity is on, you will see all events")
                            _consoleVerbosity = True
                        End If
                End Select
            Next
            writeLogFile("The application was started at: " & _startTime)
            writeLogFile("The input parameters seem correct, verbosity is selected")
            writeLogFile("The input file name was " & inputFileName)
            writeLogFile("The output XML file name was " & outPutXMLFileName)
            writeLogFile("The output CSV file name was " & outputCSVFileName)
            writeLogFile("The output Log file name was " & _logFileName)
            processInputFile(inputFileName, outPutXMLFileName, outputCSVFileName)
            Threading.Thread.Sleep(5000)
            closeProgram()
        Else
            Console.WriteLine("The command you entered is not valid, use the -help switch for help")
        End If
        ' Reached on every path, but it writes only when a log file name was given, which happens
        ' only in the four- and five-argument branches.
        writeLogFile("The application has completed")
    End Sub
    ''' <summary>
    ''' Opens, appends one line and closes the log on every call, so each entry is on disk as soon
    ''' as it is written, at the cost of one file open per message.
    ''' </summary>
    Public Sub writeLogFile(ByVal logfileLine As String)
        'in this procedure were checking for an existing log file and appending or creating a new file if it does not exist
        If _logFileName = "" Then Exit Sub
        checkLogFile(_logFileName)
        Dim sw As New StreamWriter(_logFileName, True)
        ' hh is the 12-hour clock, so the tt AM/PM marker is what separates morning from afternoon
        ' entries; fff adds milliseconds.
        sw.WriteLine(DateTime.Now.ToString("yyyy-MM-dd hh:mm:ss.fff tt") & " " & logfileLine)
        sw.Close()
    End Sub
    ''' <summary>
    ''' Reports elapsed time and the two counters to both the console and the log.
    ''' </summary>
    Private Sub closeProgram()
        _endTime = DateTime.Now
        ' DateDiff in minutes truncates to whole minutes: a 45-second run gives 0 and is reported
        ' as 45 seconds, while a 150-second run gives 2 and is reported as 2 minutes, dropping the
        ' remaining 30 seconds.
        Dim elapsedTime As Double = DateDiff(DateInterval.Minute, _startTime, _endTime)
        If elapsedTime = 0 Then
            Console.WriteLine("The application took " & DateDiff(DateInterval.Second, _startTime, _endTime) & " seconds to complete")
            writeLogFile("The application took " & DateDiff(DateInterval.Second, _startTime, _endTime) & " seconds to complete")
        Else
            Console.WriteLine("The application took " & DateDiff(DateInterval.Minute, _startTime, _endTime) & " minutes to complete")
            writeLogFile("The application took " & DateDiff(DateInterval.Minute, _startTime, _endTime) & " minutes to complete")
        End If
        Console.WriteLine("The application processed " & _totalRecordCount & " records")
        writeLogFile("The application processed " & _totalRecordCount & " records")
        Console.WriteLine("The application successfully returned " & _totalSuccessfulRecords & " records")
        writeLogFile("The application successfully returned " & _totalSuccessfulRecords & " records")
    End Sub
    ''' <summary>
    ''' Validates the input path, prepares the XML output, then for each input line builds a
    ''' request, posts it with up to three retries, and routes a successful reply to both the XML
    ''' and the CSV outputs.
    ''' </summary>
    Private Sub processInputFile(ByVal inputFile As String, ByVal outPutXMLFile As String, ByVal outputCSVFile As String)
        ' use the inputfile text to open a file stream with a read/write permissions
        consoleLineEntry("Check to see if the inputFile specified exists")

        ' A missing input file ends the batch before any output file is touched; Main still pauses
        ' and prints the summary with zero counts.
        If System.IO.File.Exists(inputFile) = False Then
            Console.WriteLine("The file you specified as an inputFile could not be found, be sure to include the complete file path.")
            writeLogFile("The file you specified as an inputFile could not be found, be sure to include the complete file path.")
            Exit Sub
        Else
            consoleLineEntry("The specified inputFile was found, begin processing.")
        End If

        Dim currentTrackNumber As String = ""
        ' The same postURL value from the application's config file is used for every request in
        ' the run.
        Dim rootURL As String = ConfigurationSettings.AppSettings("postURL")
        Console.WriteLine("The Tracking URL is: " & ConfigurationSettings.AppSettings("postURL").ToString())
        writeLogFile("The Tracking URL Is: " & ConfigurationSettings.AppSettings("postURL").ToString())

        'the next line checks for an exsisting out put file and then creates one.
        checkOutputFile(outPutXMLFile)


        Dim inputReader As New StreamReader(inputFile)
        ' checkOutputFile has just deleted and recreated this file; the writer stays open across
        ' the whole loop and is closed only after it.
        Dim xmlWriter As New StreamWriter(outPutXMLFile)

        '@@@@ This line is required For TLS communications -otherwise you may have communications errors.
        ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12

        'Read each line of the incoming file and do something with that tracking number. The global variable is incremented with each record
        For Each line As String In File.ReadLines(inputFile)
            ' File.ReadLines streams the input lazily, one tracking number per line; the counter
            ' goes up before anything can fail, so every line gets a number.
            _totalRecordCount = _totalRecordCount + 1
            currentTrackNumber = line

            Console.WriteLine(_totalRecordCount & ": Now checking tracking number:" & currentTrackNumber)
            writeLogFile(_totalRecordCount & ": Now checking tracking number:" & currentTrackNumber)

            ' Only one leading uppercase T is removed; a lowercase t is sent unchanged. A blank
            ' line is posted as an empty tracking number.
            If Left(currentTrackNumber, 1) = "T" Then
                ' Example: "T12345" becomes "12345", and "TT12" becomes "T12" because only one
                ' character is removed.
                consoleLineEntry("Removing the leading 'T', the new tracking number is " & currentTrackNumber.Remove(0, 1))
                writeLogFile("Removing the leading 'T', the new tracking number is " & currentTrackNumber.Remove(0, 1))
                currentTrackNumber = currentTrackNumber.Remove(0, 1)
            End If

            consoleLineEntry("Initialize Access XML")
            writeLogFile("Initialize Access XML")

            ' Get the line of Access Request XML filled out with the proper Access Key, User Id, Password and Valid
            Dim Access_Request_Xml As String = UPS.AccessRequestXmlString(currentTrackNumber)

            consoleLineEntry("Access Request XML is: " & Access_Request_Xml)
            writeLogFile("Access Request XML was built for tracking number: " & currentTrackNumber)
            ' PostXml returns the literal text "False" on any exception or non-200 status, so that
            ' string is the failure signal tested below.
            Dim response_Xml As String = UPS.PostXml(rootURL, Access_Request_Xml)

            ' Any reply text counts as a response here, even an error document from the service;
            ' CheckXMLFile decides whether it holds tracking data.
            If response_Xml <> "False" Then
                consoleLineEntry("Response XML is: " & response_Xml)
                writeLogFile("The UPS API returned a response, see output log file for tracking number: " & currentTrackNumber)

                'checking the output CSV file
                checkCSVFile(outputCSVFile)

                'Send the XML result to be checked to see if it returned valid data
                Dim xmlStatus As String = CheckXMLFile(response_Xml)

                ' Only "1" from CheckXMLFile means success. Any other text is the error to report.
                If xmlStatus = "1" Then 'the file returned and is valid
                    Console.WriteLine(_totalRecordCount & ": The tracking number:" & currentTrackNumber & " processed successfully")
                    writeLogFile(_totalRecordCount & ": The tracking number:" & currentTrackNumber & " processed successfully")
                    'Write the returned XML to the out put file in a pretty way, then write the results to the output CSV file
                    xmlWriter.WriteLine(UPS.PrettyXML(response_Xml) & vbCrLf)
                    ' ProcessForCSVFile catches and logs its own errors, so the success counter
                    ' below still rises when the CSV row could not be built.
                    ProcessForCSVFile(response_Xml, outputCSVFile)
                    _totalSuccessfulRecords = _totalSuccessfulRecords + 1
                Else
                    Console.WriteLine(_totalRecordCount & ": The tracking number:" & currentTrackNumber & " failed with the error message: " & xmlStatus)
                    writeLogFile(_totalRecordCount & ": The tracking number:" & currentTrackNumber & " failed with the error message: " & xmlStatus)
                End If
            Else 'there was a failure with the initial call. We will wait 30 seconds and try three more times to get the record

                ' The request XML built above is reused unchanged for each retry.
                Console.WriteLine("The UPS call failed, we will try three more times")
                writeLogFile("The UPS call failed, we will try three more times")
                ' A reply won on a retry is checked and written like a first reply.
                For i As Integer = 0 To 2
                    ' Each of the three retries waits 30 seconds first, so a line that never gets
                    ' a reply costs about 90 seconds before the loop moves on.
                    Thread.Sleep(30000)
                    response_Xml = UPS.PostXml(rootURL, Access_Request_Xml)
                    If response_Xml <> "False" Then
                        consoleLineEntry("Response XML is: " & response_Xml)
                        writeLogFile("The UPS API returned a response, see output log file for tracking number: " & currentTrackNumber)
                        checkCSVFile(outputCSVFile)
                        Dim retryStatus As String = CheckXMLFile(response_Xml)
                        If retryStatus = "1" Then
                            Console.WriteLine(_totalRecordCount & ": The tracking number:" & currentTrackNumber & " processed successfully")
                            writeLogFile(_totalRecordCount & ": The tracking number:" & currentTrackNumber & " processed successfully")
                            'Write the returned XML to the out put file in a pretty way, then write the results to the output CSV file
                            xmlWriter.WriteLine(UPS.PrettyXML(response_Xml) & vbCrLf)
                            ProcessForCSVFile(response_Xml, outputCSVFile)
                            _totalSuccessfulRecords = _totalSuccessfulRecords + 1
                        Else
                            Console.WriteLine(_totalRecordCount & ": The tracking number:" & currentTrackNumber & " failed with the error message: " & retryStatus)
                            writeLogFile(_totalRecordCount & ": The tracking number:" & currentTrackNumber & " failed with the error message: " & retryStatus)
                        End If
                        ' Any reply ends the retries, whether its status was success or an error;
                        ' only another "False" continues the loop. If all three attempts fail, no
                        ' further message is written for that line.
                        Exit For
                    End If
                Next
            End If
        Next
        ' Closing here flushes the XML output; it is reached only after the loop finishes
        ' normally.
        xmlWriter.Close()
        inputReader.Close()
    End Sub
    ' Procedure is used to check the returned request XML to make sure that it is valid and contains no status issues.
    'Once we determine that there are no issues, we can move to writing the CSV file
    Private Function CheckXMLFile(ByVal strResponse As String) As String
        Dim returnData As String
        Dim Response_Status_Code As String
        Dim xDoc As New XmlDocument()

        'If the request xml is clean, then it is returned with the success code. A reply that is
        'not XML returns the parser's message.
        Try
            xDoc.LoadXml(strResponse)
            ' Only Response elements directly under a TrackResponse element are matched, so a
            ' reply with a different root yields an empty list.
            Dim nodelist As XmlNodeList = xDoc.SelectNodes("//TrackResponse/Response")

            For Each node As XmlNode In nodelist

                ' The // path searches the whole document rather than below node, so the first
                ' matching code in the reply is read; the loop exits after one pass either way.
                Response_Status_Code = node.SelectSingleNode("//TrackResponse/Response/ResponseStatusCode").InnerText

                If Response_Status_Code = "1" Then
                    returnData = Response_Status_Code
                    Exit For
                Else
                    ' If the reply has no ErrorDescription, SelectSingleNode yields Nothing and
                    ' .InnerText throws, so the Catch returns that exception message instead.
                    returnData = node.SelectSingleNode("//TrackResponse/Response/Error/ErrorDescription").InnerText
                    Exit For
                End If
            Next
        Catch ex As Exception
            returnData = ex.Message
        End Try
        Return returnData
    End Function
    ''' <summary>
    ''' Turns one successful reply into a CSV row whose 31 fields line up with the header written by
    ''' checkCSVFile, and appends it through writeCSVFile.
    ''' </summary>
    Private Sub ProcessForCSVFile(ByVal strResponse As String, ByVal outputCSVFile As String)
        Dim Tracking_Number As String
        Dim xDoc As New XmlDocument()

        ' This load sits outside the Try, but the same string already parsed in CheckXMLFile
        ' before "1" could be returned, so loading it again succeeds.
        xDoc.LoadXml(strResponse)

        Try
            ' One row is written per Shipment element; because the paths inside use //, each row
            ' takes the first matching values found anywhere in the reply.
            Dim nodelist As XmlNodeList = xDoc.SelectNodes("//TrackResponse/Shipment")

            For Each node As XmlNode In nodelist

                'Nodes starting with Shipment path
                Tracking_Number = node.SelectSingleNode("//TrackResponse/Shipment/Package/TrackingNumber").InnerText
                Dim Shipment_Status As String = node.SelectSingleNode("//TrackResponse/Shipment/Package/Activity/Status/StatusType/Code").InnerText
                ' Unlisted status codes fall through unchanged, so the raw code is written to the
                ' Status column.
                Select Case Shipment_Status
                    Case "I"
                        Shipment_Status = "In Transit"
                    Case "D"
                        Shipment_Status = "Delivered"
                    Case "X"
                        Shipment_Status = "Exception"
                    Case "P"
                        Shipment_Status = "Pickup"
                    Case "M"
                        Shipment_Status = "Manifest Pickup"
                End Select


                Dim Ship_Date As String = ""
                'If pickup date is null don't throw exception
                If node.SelectSingleNode("//TrackResponse/Shipment/PickupDate") Is Nothing Then
                    Ship_Date = ""
                Else
                    Ship_Date = node.SelectSingleNode("//TrackResponse/Shipment/PickupDate").InnerText
                End If

                ' These fields are read without a null check; if any is absent, .InnerText throws,
                ' and the Catch below logs the failure and skips the row.
                Dim Ship_To_City As String = node.SelectSingleNode("//TrackResponse/Shipment/ShipTo/Address/City").InnerText
                Dim Ship_To_StateProv As String = node.SelectSingleNode("//TrackResponse/Shipment/ShipTo/Address/StateProvinceCode").InnerText
                Dim Ship_To_Country As String = node.SelectSingleNode("//TrackResponse/Shipment/ShipTo/Address/CountryCode").InnerText
                Dim Service_Level As String = node.SelectSingleNode("//TrackResponse/Shipment/Service/Description").InnerText
                Dim Package_Weight As String = ""
                'If the weight is null, don't throw error
                If node.SelectSingleNode("//TrackResponse/Shipment/Package/PackageWeight/Weight") Is Nothing Then
                    Package_Weight = ""
                Else
                    Package_Weight = node.SelectSingleNode("//TrackResponse/Shipment/Package/PackageWeight/Weight").InnerText
                End If

                ' The unit code has no null check, so a missing UnitOfMeasurement/Code ends the
                ' row through the Catch below.
                Dim Weight_Measure As String = node.SelectSingleNode("//TrackResponse/Shipment/Package/PackageWeight/UnitOfMeasurement/Code").InnerText
                ' Fixed at 1 for every row; it is not read from the reply.
                Dim Number_of_Pkgs_In_Shipment As String = "1"

                Dim Del_Date As String = ""
                Dim Del_Time As String = ""
                Dim Del_To_City As String = ""
                Dim Del_To_State_Prov As String = ""
                Dim Del_To_Country As String = ""
                Dim Rec_By As String = ""
                Dim Del_Loc As String = ""
                'The node listed below will only be populated on status delivered, if the shipment has not been delivered then the path will be skipped.
                If Shipment_Status = "Delivered" Then
                    ' Delivery fields come from the first Activity element in the reply;
                    ' SignedForByName is the only one of them allowed to be absent.
                    Del_Date = node.SelectSingleNode("//TrackResponse/Shipment/Package/Activity/Date").InnerText
                    Del_Time = node.SelectSingleNode("//TrackResponse/Shipment/Package/Activity/Time").InnerText
                    Del_To_City = node.SelectSingleNode("//TrackResponse/Shipment/Package/Activity/ActivityLocation/Address/City").InnerText
                    Del_To_State_Prov = node.SelectSingleNode("//TrackResponse/Shipment/Package/Activity/ActivityLocation/Address/StateProvinceCode").InnerText
                    Del_To_Country = node.SelectSingleNode("//TrackResponse/Shipment/Package/Activity/ActivityLocation/Address/CountryCode").InnerText
                    If node.SelectSingleNode("//TrackResponse/Shipment/Package/Activity/ActivityLocation/SignedForByName") Is Nothing Then
                        Rec_By = ""
                    Else
                        Rec_By = node.SelectSingleNode("//TrackResponse/Shipment/Package/Activity/ActivityLocation/SignedForByName").InnerText
                    End If
                    Del_Loc = node.SelectSingleNode("//TrackResponse/Shipment/Package/Activity/ActivityLocation/Description").InnerText
                End If
                'The code below collects the reference numbers used in that path of the xml file
                Dim n As Integer = 0
                Dim CSVReferenceNumbers As String = ""

                ' Queries xDoc rather than node, so every ReferenceNumber under any Package in the
                ' reply is collected.
                Dim referenceNumberNodeList As XmlNodeList = xDoc.SelectNodes("//TrackResponse/Shipment/Package/ReferenceNumber")

                For Each refNode As XmlNode In referenceNumberNodeList
                    ' Each Value is followed by a comma, and Trim below strips the trailing one.
                    ' Example: values A1 and B2 give n = 2 and the field "A1,B2". A
                    ' ReferenceNumber without a Value child throws and skips the row.
                    CSVReferenceNumbers = CSVReferenceNumbers & refNode.SelectSingleNode("Value").InnerText & ","
                    n = n + 1
                Next
                ' Empty strings pad the unused columns: one for NextScheduledDelivery after the
                ' package count, and eleven for the customer and COD columns after the delivery
                ' location. This puts the count in column 30 and the quoted list in column 31. The
                ' quotes keep the list's commas inside one field.
                Dim csvRecord As String = Tracking_Number & "," & Shipment_Status & "," & Ship_Date & "," & Ship_To_City & "," & Ship_To_StateProv & "," & Ship_To_Country & "," & Service_Level & "," & Package_Weight & "," & Weight_Measure & "," & Number_of_Pkgs_In_Shipment & "," & "," & Del_Date & "," & Del_Time & "," & Del_To_City & "," & Del_To_State_Prov & "," & Del_To_Country & "," & Rec_By & "," & Del_Loc & "," & "," & "," & "," & "," & "," & "," & "," & "," & "," & "," & "," & n & "," & """" & CSVReferenceNumbers.Trim(",") & """"
                writeCSVFile(csvRecord, outputCSVFile)
            Next
        Catch ex As Exception
            ' A failure here is only logged; the caller is not told, and no row is written for
            ' that shipment.
            writeLogFile("Writing to the CSV file failed, the error message was: " & ex.Message & ". This is usually because an expected value in the returned XML file was blank and was not handled in the application")
        End Try
    End Sub

    ''' <summary>
    ''' Appends one line per call, creating the file if needed, then blocks for 2 seconds, which
    ''' adds that much to the run time for each row written.
    ''' </summary>
    Public Sub writeCSVFile(ByVal stringContents As String, ByVal outCSVFileName As String)
        Dim outputCsv As New StreamWriter(outCSVFileName, True)
        outputCsv.WriteLine(stringContents)
        outputCsv.Close()
        Threading.Thread.Sleep(2000) 'slow up the process a bit
    End Sub
    ''' <summary>
    ''' Verbose-only console output; nothing is written to the log.
    ''' </summary>
    Private Sub consoleLineEntry(ByVal textEntry As String)
        If _consoleVerbosity = True Then
            Console.WriteLine(textEntry)
        End If
    End Sub
    ''' <summary>
    ''' Called for every reply before its status is checked, so the header is written as soon as the
    ''' first reply arrives. An existing CSV, even one left by an earlier run, is appended to
    ''' without a new header.
    ''' </summary>
    Private Sub checkCSVFile(ByVal CSVFileName As String)
        If System.IO.File.Exists(CSVFileName) = False Then
            consoleLineEntry("The CSV file " & CSVFileName & " does not exist and is being created")
            writeLogFile("The CSV file " & CSVFileName & " does not exist and is being created")
            Dim fFileStream As System.IO.FileStream
            ' File.Create returns an open stream; closing it at once releases the file so the
            ' writer below can open it.
            fFileStream = System.IO.File.Create(CSVFileName)
            fFileStream.Close()
            'add the column headers to the output CSV file
            Dim columnHeader As String = "~TrackingNumber,Status,ShipDate,ShipToCity,ShipToStateProv,ShipToCountry,ServiceLevelDescription,PackageWeight,WeightMeasure,NumberOfPackagesInShipment,NextScheduledDelivery,DeliveredDate,DeliveredTime,DeliveredToCity,DeliveredToStateProv,DeliveredToCountry,ReceivedBy,DeliveredLocation,CustomerName,CustomerAttentionName,CustomerAddress1,CustomerAddress2,CustomerAddress3,CustomerPolDiv3,CustomerPostalCode,CODStatus,CODControlNumber,CODAmount,CODCurrencyType,Number of reference numbers,Reference Numbers:"
            Dim csvWriter As New StreamWriter(CSVFileName, True)
            csvWriter.WriteLine(columnHeader)
            csvWriter.Close()
        Else
            consoleLineEntry("The CSV file " & CSVFileName & " already exists and will be appended to.")
            writeLogFile("The CSV file " & CSVFileName & " already exists and will be appended to.")
        End If
    End Sub
    ''' <summary>
    ''' Creates an empty log so that writeLogFile always appends to an existing file; its message
    ''' goes to the console only in verbose mode and never to the log.
    ''' </summary>
    Private Sub checkLogFile(ByVal logfileName As String)
        If System.IO.File.Exists(logfileName) = False Then
            consoleLineEntry("The log file " & logfileName & "does not exist and is being created")
            Dim fFileStream As System.IO.FileStream
            fFileStream = System.IO.File.Create(logfileName)
            fFileStream.Close()
        End If
    End Sub
    ''' <summary>
    ''' Unlike the CSV file, the XML output is always deleted and recreated, so each run's XML file
    ''' holds only that run's replies.
    ''' </summary>
    Public Sub checkOutputFile(ByVal outputFile As String)
        consoleLineEntry("Checking the status of the output file: " & outputFile)
        If System.IO.File.Exists(outputFile) = True Then
            consoleLineEntry("The output file exists and will be deleted")
            System.IO.File.Delete(outputFile)
            consoleLineEntry("The output file " & outputFile & " was deleted")
        End If
        ' Printed on every call, even right after an existing file was deleted.
        Console.WriteLine("The output file does not exist and will be created")
        Dim fFileStream As System.IO.FileStream
        fFileStream = System.IO.File.Create(outputFile)
        fFileStream.Close()
        consoleLineEntry("The output file : " & outputFile & " was created")
    End Sub

    ''' <summary>
    ''' Shared helpers that build, send and format the tracking request and reply XML, reading their
    ''' settings from AppSettings.
    ''' </summary>
    Public Class UPS
        ''' <summary>
        ''' Builds two XML documents back to back in one string, each with its own declaration: an
        ''' AccessRequest carrying the credentials from settings, then a TrackRequest for one
        ''' number. The tracking number and setting values are inserted as text.
        ''' </summary>
        Public Shared Function AccessRequestXmlString(trackingNumber As String) As String
            Dim xml As New StringBuilder()
            Dim Access_License_Number As String = ConfigurationSettings.AppSettings("accessLicenseNumber")
            Dim User_Id As String = ConfigurationSettings.AppSettings("upsUserId")
            Dim User_Pass As String = ConfigurationSettings.AppSettings("upsUserPass")
            Dim XPCI_Version As String = ConfigurationSettings.AppSettings("xpciVersion")
            Dim Request_Option As String = ConfigurationSettings.AppSettings("requestOption")

            xml.Append("<?xml version=""1.0""?>")
            xml.Append("<AccessRequest xml:lang='en-US'> ")
            xml.Append("<AccessLicenseNumber>" & Access_License_Number & "</AccessLicenseNumber> ")
            xml.Append("<UserId>" & User_Id & "</UserId> ")
            xml.Append("<Password>" & User_Pass & "</Password> ")
            xml.Append("</AccessRequest> ")
            xml.Append("<?xml version=""1.0""?>")
            xml.Append("<TrackRequest> ")
            xml.Append("<Request> ")
            xml.Append("<TransactionReference> ")
            ' CustomerContext is fixed text and is the same on every request.
            xml.Append("<CustomerContext>Something</CustomerContext> ")
            xml.Append("</TransactionReference> ")
            xml.Append("<RequestAction>Track</RequestAction> ")
            ' RequestOption is taken from settings and is the same for every number in a run.
            xml.Append("<RequestOption>" & Request_Option & "</RequestOption> ")
            xml.Append("</Request> ")
            xml.Append("<TrackingNumber>" & trackingNumber & "</TrackingNumber> ")
            xml.Append("</TrackRequest> ")
            Return xml.ToString()
        End Function
        ''' <summary>
        ''' Returns the reply body on HTTP 200 and the text "False" otherwise. Every failure,
        ''' including connection errors, is logged and swallowed here so the batch can continue.
        ''' </summary>
        Public Shared Function PostXml(url As String, xml As String) As String
            Try

                ' Convert the xml string into a byte array.
                Dim bytes As Byte() = System.Text.Encoding.UTF8.GetBytes(xml)

                ' Prepare the web request object.
                Dim request As HttpWebRequest = DirectCast(WebRequest.Create(url), HttpWebRequest)
                request.Method = "POST"
                ' ContentLength must match the bytes written below; it uses the UTF-8 byte count
                ' rather than the string length, so multi-byte characters are counted correctly.
                request.ContentLength = bytes.Length
                request.ContentType = "application/x-www-form-urlencoded"

                ' Get a request stream.
                Dim requestStream As Stream = request.GetRequestStream()

                ' Transmit the XML string.
                requestStream.Write(bytes, 0, bytes.Length)
                requestStream.Close()

                ' Ensure the request completed successfully.
                Dim response As HttpWebResponse = DirectCast(request.GetResponse(), HttpWebResponse)
                ' GetResponse already throws for error statuses; this check sends any other
                ' non-200 code into the same Catch path.
                If response.StatusCode <> HttpStatusCode.OK Then

                    Dim message As String = String.Format("POST failed. Received HTTP {0}", response.StatusCode)
                    response.Close()
                    Throw New ApplicationException(message)
                End If

                ' Return response XML
                Dim responseStreamReader As New StreamReader(response.GetResponseStream())
                ' The whole reply is read into memory before the response is closed.
                Dim responseText As String = responseStreamReader.ReadToEnd()
                response.Close()
                Return responseText
            Catch ex As Exception
                Console.WriteLine("The request to UPS failed with the error message: " & ex.Message)
                writeLogFile("The request to UPS failed with the error message: " & ex.Message)
                Return "False"
            End Try

        End Function
        ''' <summary>
        ''' Reparses the reply and writes it back with indentation; the result is what goes into the
        ''' XML output file.
        ''' </summary>
        Public Shared Function PrettyXML(XMLString As String) As String

            Dim stringWriter As StringWriter = New StringWriter()
            Dim xmlTextWriter As XmlTextWriter = New XmlTextWriter(stringWriter)
            xmlTextWriter.Formatting = Formatting.Indented
            ' The setting is a string converted implicitly to the indent width; for example "4"
            ' indents each level by four spaces.
            xmlTextWriter.Indentation = ConfigurationSettings.AppSettings("xmlIndentation")

            Dim xmlDoc As XmlDocument = New XmlDocument()
            xmlDoc.LoadXml(XMLString)
            ' Save passes the document through the XmlTextWriter, which applies the formatting,
            ' into the StringWriter that is read below.
            xmlDoc.Save(xmlTextWriter)

            Return stringWriter.ToString()
        End Function
        Private Sub consoleLineEntry(ByVal textEntry As String)
            If _consoleVerbosity = True Then
                Console.WriteLine(textEntry)
            End If
        End Sub

    End Class

    'This class displays the help file
    Public Class Help
        ''' <summary>
        ''' Reached only from Main's one-argument branch, when that argument is -help in any letter
        ''' case.
        ''' </summary>
        Public Shared Sub displayHelpText()
            'Help text and command line reference information.
            Console.WriteLine("Welcome to the help file")
            Console.WriteLine("")
            Console.WriteLine("This application is meant to retrieve shipping data from the UPS XML web service. The application requires three parameters to be entered in the command line:")
            Console.WriteLine("InputFile Path and Name")
            Console.WriteLine("The input file should be a list of UPS tracking numbers. The numbers can begin with a T or not the application will accept them either way. Please include the entire path to the file you want to process.")
            Console.WriteLine("")
            Console.WriteLine("OutPutXMLFile Path and Name")
            Console.WriteLine("The OutPutXMLFile is where the raw XML results will be out put to. All XML results will be written to a single file. The entire file path and name should be included")
            Console.WriteLine("")
            Console.WriteLine("OutPutCSVFile Path and Name")
            Console.WriteLine("The OutPutCSVFile will be a CSV result file holding all the data returned from the requested list. The entire file path and name should be included")
            Console.WriteLine("")
            Console.WriteLine("Log Files")
            Console.WriteLine("The OutPutLogFile will need to be entered with the path. The file will be created automatically at the location provided.")
            Console.WriteLine("")
            Console.WriteLine("Verbosity Switch")
            Console.WriteLine("The verbosity switch (-v) is used to turn on more indepth display of data in the console window. This is an optional switch")
            Console.WriteLine("")
            Console.WriteLine("Command Line Format")
            Console.WriteLine("The proper format for the command line is show below: ")
            Console.WriteLine("")
            Console.WriteLine("[Program Name] [inputFilePathAndName] [OutputXMLFilePathAndName] [OutPutCSVFilePathAndName] [OutPutLogFilePathAndName] -v")
        End Sub
    End Class
End Module
