' Reads tracking numbers from an input file, one per line, and posts each one as an XML tracking
' request to a configured URL. Indented XML of each successful reply goes to an output file that
' is recreated on every run. One CSV row per shipment is appended to a CSV file that keeps its
' header and earlier rows. Main checks the arguments, then processInputFile runs each number
' through UPS.AccessRequestXmlString, UPS.PostXml, CheckXMLFile and ProcessForCSVFile.
' Module-level fields hold the start time, the verbosity switch and the record counters that
' closeProgram reports, and every step is appended to a timestamped log through writeLogFile.
Imports System.Console
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Xml

Module Module1
    ''' <summary>
    ''' Set only by closeProgram, just before the elapsed time is computed from it.
    ''' </summary>
    Public _endTime As DateTime
    ''' <summary>
    ''' Set to True only by an exact, case-sensitive "-v" fourth argument. consoleLineEntry prints
    ''' only while it is True, whereas the plain WriteLine calls print either way.
    ''' </summary>
    Public _consoleVerbosity As Boolean = False
    ''' <summary>
    ''' Initialised with the module, so it marks the start of the run. The duration closeProgram
    ''' reports from it includes Main's five-second pause.
    ''' </summary>
    Public _startTime As DateTime = DateTime.Now
    ''' <summary>
    ''' Incremented once for every line read from the input file, blank lines included, whether or
    ''' not the request later succeeds.
    ''' </summary>
    Public _totalRecordCount As Integer = 0
    ''' <summary>
    ''' Incremented only when CheckXMLFile returns "1", on the first post or on a retry.
    ''' </summary>
    Public _totalSuccessfulRecords As Integer = 0
    ''' <summary>
    ''' Built once per run from the configured location plus a 12-hour timestamp with AM/PM, so runs
    ''' started in different seconds write to separate logs. Replace removes every "/" from the
    ''' whole assembled string, including the configured prefix, not just the timestamp part.
    ''' </summary>
    Public _logFileName As String = Replace((System.Configuration.ConfigurationSettings.AppSettings("logFileLocation") + DateTime.Now.ToString("yyyy-MM-dd hh-mm-ss-tt")) + ".log", "/", "")
    ''' <summary>
    ''' Chooses a path by argument count: none prints a message, one is checked for -help, three or
    ''' four run the job, and any other count is rejected. Every path ends by logging completion and
    ''' waiting for input before the console closes.
    ''' </summary>
    Sub Main(ByVal sArgs() As String)
        Dim icount As Integer
        Dim str As String

        If sArgs.Length = 0 Then
            WriteLine("No Event argments were passed")
        Else
            If sArgs.Length = 1 Then
                For icount = 0 To sArgs.Length - 1
                    ' LCase makes the switch case-insensitive, so "-HELP" also shows the help. The
                    ' loop runs once because this branch has exactly one argument.
                    str = LCase(sArgs(icount))
                    Select Case str
                        Case "-help"
                            Help.displayHelpText()
                        Case Else
                            WriteLine("The command you entered Is Not valid, use the -help switch for help")
                    End Select
                Next
            Else
                ' Arguments are positional: input file, XML output file, then CSV output file.
                If sArgs.Length = 3 Then
                    WriteLine("The application was started at:  " + _startTime)
                    writeLogFile("The application was started at: " + _startTime)
                    WriteLine("The input parameters seem correct, no verbosity is selected")
                    writeLogFile("The input parameters seem correct, no verbosity is selected")
                    Dim inputFileName As String = ""
                    Dim OutPutXMLFile As String = ""
                    Dim OutPutCSVFile As String = ""
                    For icount = 0 To sArgs.Length - 1
                        Select Case icount
                            Case 0
                                WriteLine("The input filename = " + sArgs(icount))
                                writeLogFile("The input filename = " + sArgs(icount))
                                inputFileName = sArgs(icount)
                            Case 1
                                WriteLine("The output xml filename = " + sArgs(icount))
                                writeLogFile("The output xml filename = " + sArgs(icount))
                                OutPutXMLFile = sArgs(icount)
                            Case 2
                                WriteLine("The output csv filename = " + sArgs(icount))
                                writeLogFile("The output csv filename = " + sArgs(icount))
                                OutPutCSVFile = sArgs(icount)
                        End Select
                    Next
                    processInputFile(inputFileName, OutPutXMLFile, OutPutCSVFile)
                    ' The pause comes before closeProgram stamps the end time, so it is counted in
                    ' the reported duration.
                    System.Threading.Thread.Sleep(5000)
                    closeProgram()
                Else
                    ' Same positional layout as the three-argument branch plus a switch, but no
                    ' start-time line is printed or logged here.
                    If sArgs.Length = 4 Then
                        WriteLine("The input parameters seem correct, console verbosity has been engaged")
                        Dim inputFileName As String = ""
                        Dim OutPutXMLFile As String = ""
                        Dim OutPutCSVFile As String = ""
                        For icount = 0 To sArgs.Length - 1
                            Select Case icount
                                Case 0
                                    WriteLine("The input filename = " + sArgs(icount))
                                    writeLogFile("The input filename = " + sArgs(icount))
                                    inputFileName = sArgs(icount)
                                Case 1
                                    WriteLine("The output xml filename = " + sArgs(icount))
                                    writeLogFile("The output xml filename = " + sArgs(icount))
                                    OutPutXMLFile = sArgs(icount)
                                Case 2
                                    WriteLine("The output csv filename = " + sArgs(icount))
                                    writeLogFile("The output csv filename = " + sArgs(icount))
                                    OutPutCSVFile = sArgs(icount)
                                Case 3
                                    ' Any fourth value other than exactly "-v" is ignored without
                                    ' a message, and the run continues with verbosity off.
                                    If sArgs(icount) = "-v" Then
                                        WriteLine("Console verbosity is on, you will see all events")
                                        writeLogFile("Console verbosity is on, you will see all events")
                                        _consoleVerbosity = True
                                    End If
                            End Select
                        Next
                        processInputFile(inputFileName, OutPutXMLFile, OutPutCSVFile)
                        System.Threading.Thread.Sleep(5000)
                        closeProgram()
                    Else
                        WriteLine("The command you entered is not valid, use the -help switch for help")
                    End If
                End If
            End If
        End If
        ' Reached after every path, including help and invalid arguments, so even those runs
        ' create a log file.
        writeLogFile("The application has completed")
        Write("Press enter to exit")
        Read()
    End Sub

    ''' <summary>
    ''' Each call makes sure the file exists, opens it for append, writes one stamped line and
    ''' closes it again. Lines written before a crash are therefore already on disk, at the cost of
    ''' one file open per line.
    ''' </summary>
    Public Sub writeLogFile(logfileLine As String)
        checkLogFile(_logFileName)
        Dim log As New StreamWriter(_logFileName, True)
        ' hh is the 12-hour clock, so the trailing tt AM/PM marker is what tells morning entries
        ' from evening ones.
        log.WriteLine(DateTime.Now.ToString("yyyy-MM-dd hh:mm:ss.fff tt") + " " + logfileLine)
        log.Close()
    End Sub

    Private Sub closeProgram()
        _endTime = DateTime.Now
        Dim timeElapsed As Double
        ' A zero whole-minute difference is reported in seconds instead. Any other result is
        ' reported in minutes.
        timeElapsed = DateDiff(DateInterval.Minute, _startTime, _endTime)
        If timeElapsed = 0 Then
            WriteLine("The application took " + CStr(DateDiff(DateInterval.Second, _startTime, _endTime)) + " seconds to complete")
            writeLogFile("The application took " + CStr(DateDiff(DateInterval.Second, _startTime, _endTime)) + " seconds to complete")
        Else
            WriteLine("The application took " + CStr(DateDiff(DateInterval.Minute, _startTime, _endTime)) + " minutes to complete")
            writeLogFile("The application took " + CStr(DateDiff(DateInterval.Minute, _startTime, _endTime)) + " minutes to complete")
        End If
        WriteLine("The application processed " + CStr(_totalRecordCount) + " records")
        writeLogFile("The application processed " + CStr(_totalRecordCount) + " records")
        WriteLine("The application successfully returned " + CStr(_totalSuccessfulRecords) + " records")
        writeLogFile("The application successfully returned " + CStr(_totalSuccessfulRecords) + " records")
    End Sub

    ''' <summary>
    ''' If the input file is missing, it only reports that. Otherwise it recreates the XML output
    ''' and sends one request per line. When no reply arrives, it retries up to three times, 30
    ''' seconds apart, before moving to the next line.
    ''' </summary>
    Private Sub processInputFile(inputFile As String, outPutXMLFile As String, outputCSVFile As String)
        consoleLineEntry("Check to see if the inputFile specified exists")
        If Not File.Exists(inputFile) Then
            WriteLine("The file you specified as an inputFile could not be found, be sure to include the complete file path.")
            writeLogFile("The file you specified as an inputFile could not be found, be sure to include the complete file path.")
        Else
            consoleLineEntry("The specified inputFile was found, begin processing.")
            Dim trackingNumber As String = ""
            ' Read once per input file and reused for every request and retry.
            Dim UPSURL As String = System.Configuration.ConfigurationSettings.AppSettings("postURL")
            Dim strAccess As String
            Dim strResponse As String

            ' Deletes and recreates the XML output before the writer opens it, so that file holds
            ' only this run's replies. The CSV file is appended to instead.
            checkOutputFile(outPutXMLFile)

            'Open the input and output files for reading and writing'
            Dim inFile As New StreamReader(inputFile)
            Dim outFile As New StreamWriter(outPutXMLFile)

            'read each line and post to the service'
            Dim line As String
            ' File.ReadLines yields one line at a time rather than loading the whole file. Each
            ' line is used as the tracking number exactly as read, so spaces around it are sent
            ' too.
            For Each line In File.ReadLines(inputFile)
                _totalRecordCount += 1
                trackingNumber = line
                WriteLine(CStr(_totalRecordCount) + ": Now checking tracking number:" + trackingNumber)
                writeLogFile(CStr(_totalRecordCount) + ": Now checking tracking number:" + trackingNumber)
                ' Only an uppercase leading T is removed, and only once; "TABC" becomes "ABC". A
                ' blank line is posted as an empty tracking number.
                If Left(trackingNumber, 1) = "T" Then
                    'Remove the leading T if there is one'
                    consoleLineEntry("Removing the leading 'T', the new tracking number is " + trackingNumber.Remove(0, 1))
                    writeLogFile("Removing the leading 'T', the new tracking number is " + trackingNumber.Remove(0, 1))
                    trackingNumber = trackingNumber.Remove(0, 1)
                End If
                consoleLineEntry("Initialize Access XML")
                writeLogFile("Initialize Access XML")
                'Send the request XML to the post function'

                strAccess = UPS.AccessRequestXmlString(trackingNumber)
                consoleLineEntry("Access Request XML is: " + strAccess)
                writeLogFile("Access Request XML was built for tracking number: " + trackingNumber)
                ' PostXml reports any failure by returning the literal string "False" rather than
                ' throwing, which is what the comparison below tests.
                strResponse = UPS.PostXml(UPSURL, strAccess)

                If strResponse <> "False" Then
                    consoleLineEntry("Response XML is: " + strResponse)
                    writeLogFile("The UPS API returned a response, see output log file for tracking number: " + trackingNumber)
                    ' Runs for every reply before its status is known, so the first reply creates
                    ' the CSV file and header even if that reply reports an error.
                    checkCSVFile(outputCSVFile)
                    ' "1" is the only value treated as success. Anything else, including Nothing
                    ' for a reply without a Shipment element, is logged as the error text.
                    Dim errorText As String = CheckXMLFile(strResponse)
                    If errorText = "1" Then
                        WriteLine(CStr(_totalRecordCount) + ": The tracking number:" + trackingNumber + " processed successfully")
                        writeLogFile(CStr(_totalRecordCount) + ": The tracking number:" + trackingNumber + " processed successfully")
                        ' Each successful reply is appended in indented form, followed by a blank
                        ' line. PrettyXML parses the reply again, which CheckXMLFile has just
                        ' shown to be well-formed.
                        outFile.WriteLine(UPS.PrettyXML(strResponse) + vbNewLine)
                        ProcessForCSVFile(strResponse, outputCSVFile)
                        _totalSuccessfulRecords += 1
                    Else
                        WriteLine(CStr(_totalRecordCount) + ": The tracking number:" + trackingNumber + " failed with the error message: " + errorText)
                        writeLogFile(CStr(_totalRecordCount) + ": The tracking number:" + trackingNumber + " failed with the error message: " + errorText)
                    End If
                Else
                    WriteLine("The UPS call failed, we will try three more times")
                    writeLogFile("The UPS call failed, we will try three more times")
                    Dim UPSCallCount As Integer = 0
                    ' The counter starts at 0 and the loop runs while it is at most 2, so there
                    ' are at most three retries. The worst case is four posts and 90 seconds of
                    ' waiting. If all fail, the record counts as processed but not successful and
                    ' nothing reaches either output file.
                    Do While UPSCallCount <= 2
                        ' The wait comes before each retry, including the first.
                        System.Threading.Thread.Sleep(30000)
                        strResponse = UPS.PostXml(UPSURL, strAccess)
                        If strResponse <> "False" Then
                            consoleLineEntry("Response XML is: " + strResponse)
                            writeLogFile("The UPS API returned a response, see output log file for tracking number: " + trackingNumber)
                            ' A reply won on a retry is checked and written like a first reply.
                            checkCSVFile(outputCSVFile)
                            Dim retryErrorText As String = CheckXMLFile(strResponse)
                            If retryErrorText = "1" Then
                                WriteLine(CStr(_totalRecordCount) + ": The tracking number:" + trackingNumber + " processed successfully")
                                writeLogFile(CStr(_totalRecordCount) + ": The tracking number:" + trackingNumber + " processed successfully")
                                outFile.WriteLine(UPS.PrettyXML(strResponse) + vbNewLine)
                                ProcessForCSVFile(strResponse, outputCSVFile)
                                _totalSuccessfulRecords += 1
                            Else
                                WriteLine(CStr(_totalRecordCount) + ": The tracking number:" + trackingNumber + " failed with the error message: " + retryErrorText)
                                writeLogFile(CStr(_totalRecordCount) + ": The tracking number:" + trackingNumber + " failed with the error message: " + retryErrorText)
                            End If
                            'knock us out of the loop'
                            Exit Do
                        Else
                            ' Only a failed post advances the counter. Any reply, good or bad,
                            ' leaves the loop through the Exit Do above.
                            UPSCallCount += 1
                        End If
                    Loop
                End If
            Next
            outFile.Close()
            inFile.Close()
        End If
    End Sub

    ''' <summary>
    ''' Returns "1" when the first Shipment reports status code 1, otherwise the status description.
    ''' If the response has no Shipment element the function returns Nothing, which the caller logs
    ''' as an empty message. A reply that is not XML returns the parser's message.
    ''' </summary>
    Private Function CheckXMLFile(ByVal strResponse As String) As String
        Dim doc As New XmlDocument()
        Try
            doc.LoadXml(strResponse)
            ' With no Shipment element the list is empty, the loop body never runs, and the
            ' function's result is left as Nothing.
            Dim nodes As XmlNodeList = doc.SelectNodes("//TrackResponse/Shipment")
            For Each element As XmlNode In nodes
                ' The leading // searches the whole document rather than under element, so this
                ' reads the reply-wide status, which is the same for every Shipment.
                Dim ErrorCode As String = element.SelectSingleNode("//TrackResponse/Response/ResponseStatusCode").InnerText
                If ErrorCode = "1" Then
                    CheckXMLFile = ErrorCode
                    Exit For
                End If
                ' Reached only when the code is not "1". A missing description node throws, and
                ' the Catch below turns that into the returned text.
                CheckXMLFile = element.SelectSingleNode("//TrackResponse/Response/ResponseStatusDescription").InnerText
                ' Both branches leave after the first Shipment, so any later Shipment elements are
                ' never inspected.
                Exit For
            Next
        Catch ex As Exception
            ' A valid reply that lacks the Response status node also lands here, because InnerText
            ' on Nothing throws. The caller then logs that exception message as the failure
            ' reason.
            CheckXMLFile = ex.Message
            Return CheckXMLFile
        End Try
    End Function
    ''' <summary>
    ''' Writes one CSV row per Shipment. All paths are absolute, so each value comes from the first
    ''' match in the document. If any expected node is missing, the exception is caught and logged,
    ''' and no row is written for that shipment.
    ''' </summary>
    Private Sub ProcessForCSVFile(ByVal strResponse As String, outputCSVFile As String)
        Dim trackingNumber As String
        Dim packageStatus As String
        Dim pickupDate As String
        Dim shipToCity As String
        Dim shipToStateProv As String
        Dim shipToCountry As String
        Dim serviceLevelDescription As String
        Dim packageWeight As String
        Dim weightMeasure As String
        Dim numPackages As String

        Dim doc As New XmlDocument()
        ' LoadXml sits outside the Try, so a parse error would reach processInputFile. The caller
        ' only gets here after CheckXMLFile has parsed the same string and returned "1".
        doc.LoadXml(strResponse)
        Try
            ' One row is written per Shipment node, but every field below is read with an absolute
            ' path. A reply with two Shipment nodes therefore yields two identical rows.
            Dim nodes As XmlNodeList = doc.SelectNodes("//TrackResponse/Shipment")
            For Each element As XmlNode In nodes

                trackingNumber = element.SelectSingleNode("//TrackResponse/Shipment/Package/TrackingNumber").InnerText
                packageStatus = element.SelectSingleNode("//TrackResponse/Shipment/Package/Activity/Status/StatusType/Code").InnerText
                ' Turns the first activity's status code into a label, and any other code is kept
                ' as the raw code. Only "D" makes the delivery fields below get read.
                Select Case packageStatus
                    Case "I"
                        packageStatus = "In Transit"
                    Case "D"
                        packageStatus = "Delivered"
                    Case "X"
                        packageStatus = "Exception"
                    Case "P"
                        packageStatus = "Pickup"
                    Case "M"
                        packageStatus = "Manifest Pickup"
                End Select
                pickupDate = element.SelectSingleNode("//TrackResponse/Shipment/PickupDate").InnerText
                shipToCity = element.SelectSingleNode("//TrackResponse/Shipment/ShipTo/Address/City").InnerText
                shipToStateProv = element.SelectSingleNode("//TrackResponse/Shipment/ShipTo/Address/StateProvinceCode").InnerText
                shipToCountry = element.SelectSingleNode("//TrackResponse/Shipment/ShipTo/Address/CountryCode").InnerText
                serviceLevelDescription = element.SelectSingleNode("//TrackResponse/Shipment/Service/Description").InnerText
                packageWeight = element.SelectSingleNode("//TrackResponse/Shipment/Package/PackageWeight/Weight").InnerText
                weightMeasure = element.SelectSingleNode("//TrackResponse/Shipment/Package/PackageWeight/UnitOfMeasurement/Code").InnerText
                ' Always "1"; no node is read for it.
                numPackages = "1"

                Dim pickupDeliveryDate As String = ""
                Dim pickupDeliveryTime As String = ""
                Dim pickupDeliveryCity As String = ""
                Dim pickupDeliveryState As String = ""
                Dim pickupDeliveryCountry As String = ""
                Dim deliveredLocation As String = ""
                Dim pickupDeliveryLocation As String = ""

                ' For any other status the seven delivery fields stay empty strings, so the row
                ' keeps the same column count.
                If packageStatus = "Delivered" Then
                    pickupDeliveryDate = element.SelectSingleNode("//TrackResponse/Shipment/Package/Activity/Date").InnerText
                    pickupDeliveryTime = element.SelectSingleNode("//TrackResponse/Shipment/Package/Activity/Time").InnerText
                    pickupDeliveryCity = element.SelectSingleNode("//TrackResponse/Shipment/Package/Activity/ActivityLocation/Address/City").InnerText
                    pickupDeliveryState = element.SelectSingleNode("//TrackResponse/Shipment/Package/Activity/ActivityLocation/Address/StateProvinceCode").InnerText
                    pickupDeliveryCountry = element.SelectSingleNode("//TrackResponse/Shipment/Package/Activity/ActivityLocation/Address/CountryCode").InnerText
                    ' By the order in stringRecord, SignedForByName lands in the header's
                    ' ReceivedBy column, and the activity location Description lands in
                    ' DeliveredLocation.
                    deliveredLocation = element.SelectSingleNode("//TrackResponse/Shipment/Package/Activity/ActivityLocation/SignedForByName").InnerText
                    pickupDeliveryLocation = element.SelectSingleNode("//TrackResponse/Shipment/Package/Activity/ActivityLocation/Description").InnerText
                End If

                Dim iCount As Integer
                Dim refNumber As String = ""
                iCount = 0
                ' Queried on doc rather than element, so this collects reference numbers from
                ' every Package in the reply. Value is then looked up relative to each
                ' ReferenceNumber node.
                Dim referenceNumbers As XmlNodeList = doc.SelectNodes("//TrackResponse/Shipment/Package/ReferenceNumber")
                For Each item As XmlNode In referenceNumbers
                    ' Example: values A1 and B2 build "A1,B2,". The Trim below drops the trailing
                    ' comma, the quotes keep "A1,B2" as a single CSV field, and iCount is 2. With
                    ' no reference numbers the count is 0 and the field is an empty quoted string.
                    refNumber = refNumber + item.SelectSingleNode("Value").InnerText + ","

                    iCount += 1
                Next

                Dim stringRecord As String = ""
                ' Field order follows the header written by checkCSVFile, 31 columns in all. The
                ' eleventh (NextScheduledDelivery) and the nineteenth through twenty-ninth
                ' (customer and COD columns) are always empty, followed by the reference count and
                ' the quoted list. Only that last field is quoted.
                stringRecord = trackingNumber + "," +
                    packageStatus + "," +
                    pickupDate + "," +
                    shipToCity + "," +
                    shipToStateProv + "," +
                    shipToCountry + "," +
                    serviceLevelDescription + "," +
                    packageWeight + "," +
                    weightMeasure + "," +
                    numPackages + "," +
                    "" + "," +
                    pickupDeliveryDate + "," +
                    pickupDeliveryTime + "," +
                    pickupDeliveryCity + "," +
                    pickupDeliveryState + "," +
                    pickupDeliveryCountry + "," +
                    deliveredLocation + "," +
                    pickupDeliveryLocation + "," +
                    "" + "," +
                    "" + "," +
                    "" + "," +
                    "" + "," +
                    "" + "," +
                    "" + "," +
                    "" + "," +
                    "" + "," +
                    "" + "," +
                    "" + "," +
                    "" + "," &
                    iCount & "," +
                    """" & refNumber.Trim(","c) & """"

                writeCSVFile(stringRecord, outputCSVFile)
            Next
        Catch ex As Exception
            ' By the time this runs, the caller has already written this reply's XML, and it still
            ' counts the reply as successful. The XML output can therefore hold a shipment that
            ' has no CSV row.
            writeLogFile("Writing to the CSV file failed, the error message was: " + ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Opens in append mode for each row, so rows from earlier runs stay. checkCSVFile has already
    ''' written the header before the first row arrives.
    ''' </summary>
    Public Sub writeCSVFile(stringContents As String, outCSVFileName As String)
        Dim CSVOut As New StreamWriter(outCSVFileName, True)
        CSVOut.WriteLine(stringContents)
        CSVOut.Close()
    End Sub
    ''' <summary>
    ''' Prints to the console only when the -v switch set _consoleVerbosity; nothing is logged.
    ''' </summary>
    Private Sub consoleLineEntry(textEntry As String)
        If _consoleVerbosity = True Then
            WriteLine(textEntry)
        End If
    End Sub
    ''' <summary>
    ''' The header is written only when the file is absent. An existing file is appended to as it
    ''' is, even if it is empty or has other columns.
    ''' </summary>
    Private Sub checkCSVFile(CSVFileName As String)
        If Not File.Exists(CSVFileName) Then
            consoleLineEntry("The CSV file " + CSVFileName + " does not exist and is being created")
            writeLogFile("The CSV file " + CSVFileName + " does not exist and is being created")
            ' The continued pieces join without a separator, so "NextScheduled" and "Delivery"
            ' form one column name. The header's first column name starts with "~".
            Dim headerRecord As String = "~TrackingNumber,Status,ShipDate,ShipToCity,ShipToStateProv,ShipToCountry,ServiceLevelDescription,PackageWeight,WeightMeasure,NumberOfPackagesInShipment,NextScheduled" _
                + "Delivery,DeliveredDate,DeliveredTime,DeliveredToCity,DeliveredToStateProv,DeliveredToCountry,ReceivedBy,DeliveredLocation,CustomerName,CustomerAttentionName,CustomerAddress1" _
                + ",CustomerAddress2,CustomerAddress3,CustomerPolDiv3,CustomerPostalCode,CODStatus,CODControlNumber,CODAmount,CODCurrencyType,Number of reference numbers,Reference Numbers:"
            Dim fp As FileStream
            ' Creates an empty file and closes it so the append-mode writer below can open it and
            ' put the header on the first line.
            fp = File.Create(CSVFileName)
            fp.Close()
            Dim CSVfp As New StreamWriter(CSVFileName, True)
            CSVfp.WriteLine(headerRecord)
            CSVfp.Close()
        Else
            consoleLineEntry("The CSV file " + CSVFileName + " already exists and will be appended to.")
            writeLogFile("The CSV file " + CSVFileName + " already exists and will be appended to.")
        End If
    End Sub

    Private Sub checkLogFile(logfileName As String)
        If Not File.Exists(logfileName) Then
            ' Uses consoleLineEntry rather than writeLogFile, since writeLogFile calls this
            ' routine and logging from here would recurse.
            consoleLineEntry("The log file " + logfileName + "does not exist and is being created")
            Dim fp As FileStream
            fp = File.Create(logfileName)
            fp.Close()
        End If
    End Sub

    ''' <summary>
    ''' Always leaves a new empty file at the path, deleting any existing file first.
    ''' </summary>
    Public Sub checkOutputFile(outputFile As String)
        consoleLineEntry("Checking the status of the output file: " + outputFile)
        If File.Exists(outputFile) Then
            consoleLineEntry("The output file exists and will be deleted")
            File.Delete(outputFile)
            consoleLineEntry("The output file " + outputFile + " was deleted")
        End If
        ' Printed on every call, whether or not a file was just deleted, and regardless of
        ' verbosity.
        WriteLine("The output file does not exist and will be created")
        Dim fp As FileStream
        fp = File.Create(outputFile)
        fp.Close()
        consoleLineEntry("The output file : " + outputFile + " was created")
    End Sub

    ''' <summary>
    ''' Builds each tracking request, posts it and formats replies. The shared methods keep no state
    ''' of their own; they read configuration settings and the module's verbosity flag.
    ''' </summary>
    Public Class UPS
        ''' <summary>
        ''' Returns two XML documents back to back, each with its own declaration: a credential
        ''' block filled from configuration, then a track request. The configured values and the
        ''' tracking number are inserted as raw text.
        ''' </summary>
        Public Shared Function AccessRequestXmlString(trackingNumber As String) As String
            Dim builder As New StringBuilder()
            Dim strAccessLicenseNumber As String = System.Configuration.ConfigurationSettings.AppSettings("accessLicenseNumber")
            Dim struserId As String = System.Configuration.ConfigurationSettings.AppSettings("upsUserId")
            Dim strUserPass As String = System.Configuration.ConfigurationSettings.AppSettings("upsUserPass")
            Dim strXPCIVersion As String = System.Configuration.ConfigurationSettings.AppSettings("xpciVersion")
            Dim strRequestOption As String = System.Configuration.ConfigurationSettings.AppSettings("requestOption")

            builder.Append("<?xml version=""1.0""?>")
            builder.Append("<AccessRequest xml:lang='en-US'> ")
            builder.Append("<AccessLicenseNumber>" + strAccessLicenseNumber + "</AccessLicenseNumber> ")
            builder.Append("<UserId>" + struserId + "</UserId> ")
            builder.Append("<Password>" + strUserPass + "</Password> ")
            builder.Append("</AccessRequest> ")

            builder.Append("<?xml version=""1.0""?>")
            builder.Append("<TrackRequest> ")
            builder.Append("<Request> ")
            builder.Append("<TransactionReference> ")
            ' This same context value is sent with every tracking number.
            builder.Append("<CustomerContext>Something</CustomerContext> ")
            builder.Append("</TransactionReference> ")
            builder.Append("<RequestAction>Track</RequestAction> ")
            builder.Append("<RequestOption>" + strRequestOption + "</RequestOption> ")
            builder.Append("</Request> ")
            builder.Append("<TrackingNumber>" + trackingNumber + "</TrackingNumber> ")
            builder.Append("</TrackRequest> ")
            AccessRequestXmlString = builder.ToString
        End Function

        Public Shared Function PostXml(url As String, xml As String) As String

            Try
                ' ContentLength must be the UTF-8 byte count, not the string length, because a
                ' non-ASCII character takes more than one byte.
                Dim bytes As Byte() = Encoding.UTF8.GetBytes(xml)

                ' Create the web request  
                Dim request As HttpWebRequest = CType(WebRequest.Create(url), HttpWebRequest)

                ' Set type to POST  
                request.Method = "POST"
                request.ContentLength = bytes.Length
                request.ContentType = "application/x-www-form-urlencoded"

                Dim requestStream As Stream = request.GetRequestStream()

                requestStream.Write(bytes, 0, bytes.Length)
                requestStream.Close()

                ' GetResponse throws a WebException for error status codes, which the Catch
                ' handles. The Else branch therefore sees only other non-error codes.
                Dim response As HttpWebResponse = CType(request.GetResponse(), HttpWebResponse)
                If response.StatusCode = HttpStatusCode.OK Then
                    Dim reader As New StreamReader(response.GetResponseStream())
                    PostXml = reader.ReadToEnd()
                    response.Close()
                Else
                    ' status code != OK 
                    Dim message As String = String.Format("POST failed. Received HTTP {0}", response.StatusCode)
                    response.Close()
                    Throw New ApplicationException(message)
                End If
            Catch ex As Exception
                WriteLine("The request to UPS failed with the error message: " + ex.Message)
                writeLogFile("The request to UPS failed with the error message: " + ex.Message)
                ' Every failure, such as a bad URL, a network error or a non-OK status, becomes
                ' the string "False". processInputFile uses that string to start its retries.
                PostXml = "False"
            End Try
        End Function

        ''' <summary>
        ''' Parses the reply and writes it back out indented by the configured xmlIndentation
        ''' setting. It throws on malformed input, so it is called only with a reply that has
        ''' already been parsed.
        ''' </summary>
        Public Shared Function PrettyXML(ByVal XMLString As String) As String

            ' Write the XML to the string writer with indenting.
            Dim stringWriter As New StringWriter
            Dim xmlTextWriter As New XmlTextWriter(stringWriter)
            xmlTextWriter.Formatting = Formatting.Indented
            ' CInt throws if the configured setting is not a number.
            xmlTextWriter.Indentation = CInt(System.Configuration.ConfigurationSettings.AppSettings("xmlIndentation"))
            ' Use an XmlDocument to format the XML.
            Dim xmlDocument As XmlDocument = New XmlDocument()
            xmlDocument.LoadXml(XMLString)
            xmlDocument.Save(xmlTextWriter)

            Return stringWriter.ToString

        End Function

        Private Sub consoleLineEntry(textEntry As String)
            ' Reads the module-level flag, so it matches the module's own consoleLineEntry.
            If _consoleVerbosity = True Then
                WriteLine(textEntry)
            End If
        End Sub

    End Class

    Public Class Help
        ''' <summary>
        ''' Prints the usage text. Main calls it only when the single argument is -help.
        ''' </summary>
        Public Shared Sub displayHelpText()
            WriteLine("Welcome to the help file")
            WriteLine("")
            WriteLine("This application is meant to retrieve shipping data from the UPS XML web service. The application requires three parameters to be entered in the command line:")
            WriteLine("InputFile Path and Name")
            WriteLine("The input file should be a list of UPS tracking numbers. The numbers can begin with a T or not the application will accept them either way. Please include the entire path to the file you want to process.")
            WriteLine("")
            WriteLine("OutPutXMLFile Path and Name")
            WriteLine("The OutPutXMLFile is where the raw XML results will be out put to. All XML results will be written to a single file. The entire file path and name should be included")
            WriteLine("")
            WriteLine("OutPutCSVFile Path and Name")
            WriteLine("The OutPutCSVFile will be a CSV result file holding all the data returned from the requested list. The entire file path and name should be included")
            WriteLine("")
            WriteLine("Verbosity Switch")
            WriteLine("The verbosity switch (-v) is used to turn on more indepth display of data in the console window. This is an optional switch")
            WriteLine("")
            WriteLine("Log Files")
            WriteLine("Each time the application is ran, a log file will be created that can be used to view everything that occurred when the application processed. This log file can be found in the same directory as the Console Application")
            WriteLine("")
            WriteLine("Command Line Format")
            WriteLine("The proper format for the command line is show below: ")
            WriteLine("")
            WriteLine("[Program Name] [inputFilePathAndName] [OutputXMLFilePathAndName] [OutPutCSVFilePathAndName] -v")
        End Sub
    End Class

End Module
