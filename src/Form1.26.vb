' Imports one local file as a new document into a folder on a document-management REST service and
' reports the outcome through the progress list, the log, the exception tree and shared counters.
' ImportFile first looks up the folder and its workspace through CachedRestGet. It then skips
' temp, empty and unknown-type files and, if enabled, runs a duplicate check. Next it builds a
' profile whose required fields come from the caller's dictionary, then the folder profile, then
' the workspace. Finally it streams a multipart POST and reads the JSON reply. Option Compare Text
' makes every = and Select Case string test here case-insensitive, which the import type checks
' rely on.
Option Compare Text

Imports System.Text
Imports System.IO
Imports System.Net
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Web.Script.Serialization

Partial Public Class Form1
    Inherits Form

    ''' <summary>
    ''' Returns True only when the service accepts the file as a new, non-duplicate document.
    ''' returncode receives the HTTP status as text, "-1" for a dropped connection, or "200" for the
    ''' temp, zero-byte, unknown-extension and duplicate skips. newdocobj receives the reply's data
    ''' object. versionimporttype, docnum and version matter only for supervised imports. When
    ''' newdocprofile is given, that same dictionary instance becomes the profile, so every default
    ''' added here is still in it after the call returns.
    ''' </summary>
    Private Function ImportFile(filepath As String, folderid As String, foldertype As String, foldername As String, ByRef returncode As String, importtype As String, ByRef newdocobj As Object, versionimporttype As Integer, docnum As Integer, version As Integer, Optional newdocprofile As Dictionary(Of String, String) = Nothing, Optional docname As String = "") As Boolean

        'Since version 6.4.1 returncode contains the actual return code not the status description

        Dim responseObj As Object
        ' rc stays Nothing whenever GetResponse throws, so the check after the send can tell a
        ' readable reply from a failed one without a separate flag.
        Dim rc As HttpWebResponse = Nothing
        Dim success As Boolean
        Dim apifunction As String
        Dim progresslvi As ListViewItem
        ' The library is the text before the first "!" in folderid, e.g. "LIB!1234" gives "LIB";
        ' an id with no "!" is used whole. The library is placed in every REST path below: folder,
        ' workspace, class and the upload endpoint.
        Dim library As String = folderid.Split("!"c)(0)
        Dim sourcefile As New FileInfo(filepath)
        Dim defaultclass As String = ""
        Dim defaultext As String = ""
        ' Read from the author combo box when the call starts; it is used only when the profile
        ' has no author key.
        Dim defaultauth As String = cbAuthor.Text
        ' The signed-in user id becomes the operator whenever the profile does not carry one.
        Dim defaultoperator As String = userid
        Dim sr As StreamReader
        Dim webtext As String
        Dim subdir As String
        ' Set by the duplicate check for every import type that runs one, not only emails. When
        ' True, the upload is skipped and the duplicate branch near the end runs instead.
        Dim duplicateemail As Boolean = False
        Dim duplicateobj As Object = Nothing
        Dim Node As TreeNode
        Dim i As Integer
        Dim classobj As Object
        Dim folderobj As Object = Nothing
        Dim workspaceobj As Object = Nothing
        ' Any required field that cannot be filled sets this flag. The loop still checks the
        ' remaining fields, so every missing field is logged before the single abort decision
        ' further down.
        Dim nimportfailureaction As Boolean = False
        Dim UseFileContent As Boolean = False
        Dim ErrorNode As TreeNode
        ' Matches a whitespace character followed by a bracketed pair of digit runs joined by "v".
        ' For example, "Budget (12v3)" contains the match " (12v3)", which is removed to leave
        ' "Budget".
        Dim pattern As String = "\s\(\d+v\d+\)"
        Dim legacydocumentcreateupdate As Boolean = False
        ' Set only for .msg files. The reply handling then reads an activity_date in the returned
        ' data as a sign that the email already existed, not as a new import.
        Dim UseEmailProfile As Boolean = False
        Dim humanreadablestatus As String = ""
        Dim FileFound As Boolean = False
        ' Reset for each required field. It records that the folder profile supplied the value, so
        ' the workspace lookup is skipped.
        Dim valid_required_field As Boolean
        ' Display form of filepath used in log lines and progress rows. File opening, deletion and
        ' the multipart file name all still use filepath itself.
        Dim fullfilepath As String = FromExtendedPath(filepath)

        ' Calculate time taken for the send of the file
        Dim uploadtimer As New Stopwatch()
        ' Holds the elapsed milliseconds when the last body byte was written. It is logged next to
        ' the response wait, so send time and server time can be told apart.
        Dim firstByteSendMS As Long = 0
        ' Holds the Content-Length value, i.e. the total body bytes, which the timing log reports
        ' in KB after the response arrives.
        Dim bytesSentFromStream As Long = 0

        ' String-valued profile that is sent as doc_profile. It is either a fresh dictionary or
        ' the caller's newdocprofile instance itself.
        Dim docProfileFields As Dictionary(Of String, String)
        ' Top-level JSON request body, holding doc_profile plus flags such as the warnings flag
        ' and the supervised import type.
        Dim docUpdateProfileFields As Dictionary(Of String, Object)

        ' Runs before the new status row for this file is added to lvProgress.
        Call TrimProgressList()

        Try

            ' Only the progress label depends on this PST test. The duplicate check below uses the
            ' lower-case "pst" case, which still matches any casing because of Option Compare
            ' Text.
            If importtype.ToUpper = "PST" Then
                ' For pst imports, document name argument is name of pst file, must extract email subject from newdocprofile dictionary
                If newdocprofile IsNot Nothing Then
                    If newdocprofile.ContainsKey("name") Then
                        ' For PST imports docname names the container file, so the label uses the
                        ' profile's name key. With no profile, or no name key, a fixed placeholder
                        ' is shown instead.
                        humanreadablestatus = "Importing: " + newdocprofile("name")
                    Else
                        humanreadablestatus = "Importing: Unknown email subject"
                    End If
                Else
                    humanreadablestatus = "Importing: Unknown email subject"
                End If
            Else
                ' docname is not provided, just use file name
                If docname <> "" Then
                    ' An explicit docname labels the row; otherwise the full display path is shown
                    ' until the outcome text replaces it.
                    humanreadablestatus = "Importing: " + docname
                Else
                    humanreadablestatus = "Importing: " + fullfilepath
                End If
            End If

            ' The row is kept in progresslvi and rewritten in place with upload percentages and
            ' outcome text. Some outcome branches instead add a fresh row and repoint progresslvi
            ' to it, leaving this row at its last text.
            progresslvi = lvProgress.Items.Add(humanreadablestatus)
            ' Lets the list repaint before the blocking REST calls start. It also lets any other
            ' queued UI events run in the middle of this method.
            Application.DoEvents()

            ' success starts False and is set True only in the two imported-document branches near
            ' the end, so every other exit path returns False.
            success = False
            ' The folder endpoint is library plus the full folderid, including its library prefix,
            ' e.g. ".../libraries/LIB/folders/LIB!1234".
            apifunction = customerendpoint + "/libraries/" + library + "/folders/" + folderid

            '-------------------------------------------------------------------------------------------------------
            ' Verify that the server folder exists
            '-------------------------------------------------------------------------------------------------------

            folderobj = CachedRestGet(apifunction, bolAborted)
            ' bolAborted is read right after each cached GET. When it is set, the method clears
            ' bolProcessing and returns False without writing an outcome, so the progress row
            ' keeps its Importing text and returncode is left as passed in.
            If bolAborted Then
                bolProcessing = False
                success = False
                Return success
            End If

            ' Each reply is unwrapped from its data property. A folder reply without data is
            ' treated as not found, and the workspace is fetched only for a found folder, using
            ' the folder's workspace_id.
            If folderobj IsNot Nothing Then
                If folderobj.containskey("data") Then
                    folderobj = folderobj("data")

                    '-------------------------------------------------------------------------------------------------------
                    ' Get the workspace meta data
                    '-------------------------------------------------------------------------------------------------------

                    apifunction = customerendpoint + "/libraries/" + library + "/workspaces/" + folderobj("workspace_id")
                    ' The workspace is fetched through the same cache. Below, it is used only as
                    ' the last source for required custom fields.
                    workspaceobj = CachedRestGet(apifunction, bolAborted)
                    ' Same abort check as for the folder lookup, with the same early return.
                    If bolAborted Then
                        bolProcessing = False
                        success = False
                        Return success
                    End If
                    If workspaceobj IsNot Nothing Then
                        If workspaceobj.containskey("data") Then
                            workspaceobj = workspaceobj("data")
                        Else
                            ' A workspace reply without data leaves workspaceobj as Nothing. Any
                            ' required custom field missing from both the profile and the folder
                            ' profile then becomes an import failure.
                            workspaceobj = Nothing
                        End If
                    End If
                Else
                    ' A folder reply without data clears both objects, so control goes to the
                    ' folder-not-found branch at the end.
                    folderobj = Nothing
                    workspaceobj = Nothing
                End If
            End If

            ' The checks run in a fixed order: folder found, file name not starting with "~",
            ' non-zero length, known extension, then not a duplicate. The first check that fails
            ' selects its else branch, which logs the reason and returns False.
            If folderobj IsNot Nothing Then
                ' Names starting with "~" are counted as skipped temp files and never uploaded.
                If Not sourcefile.Name.StartsWith("~") Then
                    ' The zero-length test also guarantees a non-zero divisor for the percentage
                    ' arithmetic in the streaming upload.
                    If sourcefile.Length > 0 Then

                        ' subdir holds the extension without its dot, e.g. "report.MSG" gives
                        ' "MSG" and a file with no extension gives "". It serves as the file type
                        ' key, the MSG test, the supervised extension field and the tooltip text.
                        subdir = sourcefile.Extension
                        If subdir.StartsWith(".") Then subdir = subdir.Substring(1)

                        '----------------------------------------------------------------------------------
                        ' get document name
                        '----------------------------------------------------------------------------------
                        If docname = "" Then docname = Path.GetFileNameWithoutExtension(filepath)

                        '----------------------------------------------------------------------------------
                        ' remove iManage version string from email subject
                        '----------------------------------------------------------------------------------
                        For Each k In Regex.Matches(docname, pattern)
                            ' Replace removes every occurrence of the matched text, so the same
                            ' version tag repeated twice disappears in one pass. When no docname
                            ' was passed, the file name without extension is cleaned this way too.
                            docname = docname.Replace(k.ToString, "")
                        Next

                        ' Names are capped at 254 characters; a 300-character subject keeps
                        ' characters 0 through 253 and loses the rest.
                        If docname.Length > 254 Then
                            docname = docname.Substring(0, 254)
                        End If

                        'Lookup extension
                        'get file meta data, we have to do this regardless so that we can get the MS Office associated app code
                        If chkImportKnownOnly.Checked = False Then
                            ' If allow auto creation of file types is turned on
                            FileFound = AddFileType(subdir, library)
                            ' With auto-creation on, FileFound comes from AddFileType. GetDocType
                            ' is still called so defaultext can be obtained for the profile's type
                            ' key, and its own result is ignored on this path.
                            GetDocType(subdir, defaultext, library)
                        Else
                            ' With known-types-only checked, only a successful GetDocType lookup
                            ' lets the file through; otherwise the unknown-extension branch runs.
                            If GetDocType(subdir, defaultext, library) Then
                                FileFound = True
                            End If
                        End If

                        ' When FileFound is False, the file is counted as skipped and the row
                        ' tooltip tells the user which extension needs a file type.
                        If FileFound Then

                            ' For MSG files the email default class is used when no class has been set
                            If subdir.ToUpper = "MSG" Then
                                ' defaultclass starts empty, so the class default comes from the
                                ' email class box for .msg files and from the document class box
                                ' for all others. A class key already present in newdocprofile
                                ' still wins later.
                                If defaultclass = "" Then defaultclass = cbEmailDocClass.Text
                                UseEmailProfile = True
                            Else
                                If defaultclass = "" Then defaultclass = cbDocClass.Text
                            End If


                            ' ----------------------------------------------------------------------------------------------------
                            ' Check for duplicate
                            '-----------------------------------------------------------------------------------------------------
                            If chkCheckForDuplicates.Checked Then

                                ' These cases match case-insensitively because of Option Compare
                                ' Text. An import type that is not listed leaves duplicateemail
                                ' False, and the file is uploaded without a check.
                                Select Case importtype
                                    Case "normal"
                                        ' Normal imports pass the same fixed default date for both
                                        ' creation and edit, the same values the csv case starts
                                        ' from when a row supplies none.
                                        duplicateemail = IsDuplicate(docname, folderid, filepath, duplicateobj, #1/1/1900#, #1/1/1900#)

                                    Case "zip"
                                        ' Zip entries use their own duplicate test and also fill
                                        ' duplicateobj for the duplicate branch below.
                                        duplicateemail = IsZipDuplicate(docname, folderid, filepath, duplicateobj)

                                    Case "pst"
                                        'For pst files do not check for duplicates, each email will be checked by ImportPSTMessage()
                                        duplicateemail = False

                                    Case "csv"
                                        ' Dates should be in invariant format (YYYY-MM-DD) with optional time (HH:MM:SS)
                                        Dim createdate As Date = #1/1/1900#
                                        ' Both dates start at the same fixed default and are
                                        ' replaced only by keys present in the row.
                                        Dim editdate As Date = #1/1/1900#

                                        ' csv imports require newdocprofile, because Nothing here
                                        ' throws into the outer handler and the file fails. CDate
                                        ' parses using the current culture. file_create_date and
                                        ' file_edit_date are read after create_date and edit_date,
                                        ' so when a row has both kinds, the file dates are the
                                        ' ones compared.
                                        If newdocprofile.ContainsKey("create_date") Then
                                            createdate = CDate(newdocprofile("create_date"))
                                        End If
                                        If newdocprofile.ContainsKey("edit_date") Then
                                            editdate = CDate(newdocprofile("edit_date"))
                                        End If
                                        If newdocprofile.ContainsKey("file_create_date") Then
                                            createdate = CDate(newdocprofile("file_create_date"))
                                        End If
                                        If newdocprofile.ContainsKey("file_edit_date") Then
                                            editdate = CDate(newdocprofile("file_edit_date"))
                                        End If
                                        If newdocprofile.ContainsKey("name") Then
                                            ' A name in the row is compared instead of docname.
                                            ' This matches what will be uploaded, because the
                                            ' profile keeps the row's name key over docname.
                                            duplicateemail = IsDuplicate(newdocprofile("name"), folderid, filepath, duplicateobj, createdate, editdate)
                                        Else
                                            duplicateemail = IsDuplicate(docname, folderid, filepath, duplicateobj, createdate, editdate)
                                        End If

                                End Select

                            End If

                            ' Only when no duplicate was reported does the profile get built and
                            ' the upload run.
                            If duplicateemail = False Then

                                ' UseFileSizeOnImport defaults to "Y". Any value other than N, in
                                ' any casing, adds the file size to the profile.
                                If GetRegSetting("UseFileSizeOnImport", "Y").ToUpper <> "N" Then
                                    UseFileContent = True
                                Else
                                    UseFileContent = False
                                End If

                                ' Get file creation date but ensure it is not later than file modification date
                                Dim createdate As Date = sourcefile.CreationTime
                                ' The local file times are read once here and reused for both file
                                ' date fields of the profile.
                                Dim editdate As Date = sourcefile.LastWriteTime
                                ' A copied file often gets a new creation time while keeping its
                                ' older write time, so the creation time is lowered to the write
                                ' time to keep create no later than edit.
                                If createdate > editdate Then createdate = editdate

                                ' Only "folder" is handled. Any other foldertype falls out of this
                                ' Select with success False and the progress row still showing its
                                ' Importing text.
                                Select Case foldertype

                                    Case "folder"

                                        '-------------------------------------------------------------------------------------------------------
                                        ' Add document meta data to document, replace any missing / disabled required fields with default values
                                        '-------------------------------------------------------------------------------------------------------

                                        docUpdateProfileFields = New Dictionary(Of String, Object) ' this dictionary holds the request body, including the doc profile
                                        ' Replaced by the caller's dictionary when one is given,
                                        ' so this fresh instance is used only when newdocprofile
                                        ' is Nothing.
                                        docProfileFields = New Dictionary(Of String, String) ' this dictionary holds the doc meta data

                                        If newdocprofile IsNot Nothing Then
                                            ' The caller's dictionary is used as-is, not copied,
                                            ' so defaults added below stay in it after the call.
                                            ' Existing keys are never overwritten; only missing
                                            ' ones receive defaults. Key lookups use that
                                            ' dictionary's own comparer, which is case-sensitive
                                            ' unless the caller built it otherwise.
                                            docProfileFields = newdocprofile
                                            'check if doc name is specified in dictionary, add default if not
                                            If Not docProfileFields.ContainsKey("name") Then
                                                docProfileFields.Add("name", docname)
                                            End If
                                            'check if doc extension is specified in dictionary, add default if not
                                            If Not docProfileFields.ContainsKey("type") Then
                                                docProfileFields.Add("type", defaultext)
                                            End If
                                            'check if doc class is specified in dictionary, add default if not
                                            If Not docProfileFields.ContainsKey("class") Then
                                                docProfileFields.Add("class", defaultclass)
                                            End If
                                            'check if doc author is specified in dictionary, add default if not
                                            If Not docProfileFields.ContainsKey("author") Then
                                                docProfileFields.Add("author", defaultauth)
                                            End If
                                            'check if doc operator is specified in dictionary, add default if not
                                            If Not docProfileFields.ContainsKey("operator") Then
                                                docProfileFields.Add("operator", defaultoperator)
                                            End If
                                            'check if file creation date is specified by csv file, otherwise use the file's creation date
                                            If Not docProfileFields.ContainsKey("file_create_date") Then
                                                ' The "o" format writes round-trip ISO 8601 text
                                                ' with seven fractional second digits and, for these
                                                ' local file times, the UTC offset.
                                                docProfileFields.Add("file_create_date", createdate.ToString("o"))
                                            End If
                                            'check if file edit date is specified by csv file, otherwise use the file's modification date
                                            If Not docProfileFields.ContainsKey("file_edit_date") Then
                                                docProfileFields.Add("file_edit_date", editdate.ToString("o"))
                                            End If
                                            If UseFileContent Then
                                                If Not docProfileFields.ContainsKey("size") Then
                                                    ' The size is the decimal text of the byte count,
                                                    ' e.g. a 2048-byte file gives "2048". It is added
                                                    ' only when UseFileContent is on and the row has
                                                    ' none.
                                                    docProfileFields.Add("size", sourcefile.Length.ToString)
                                                End If
                                            End If
                                        Else
                                            ' Without a caller profile the dictionary gets name,
                                            ' author, operator, type, class and both file dates,
                                            ' plus size when enabled. Add cannot collide here
                                            ' because the dictionary is empty.
                                            docProfileFields.Add("name", docname)
                                            docProfileFields.Add("author", defaultauth)
                                            docProfileFields.Add("operator", defaultoperator)
                                            docProfileFields.Add("type", defaultext)
                                            docProfileFields.Add("class", defaultclass)
                                            docProfileFields.Add("file_create_date", createdate.ToString("o"))
                                            docProfileFields.Add("file_edit_date", editdate.ToString("o"))
                                            If UseFileContent Then
                                                docProfileFields.Add("size", sourcefile.Length.ToString)
                                            End If
                                        End If

                                        ' get the doc class definition and add required fields
                                        If chkDebug.Checked Then
                                            ' The class key always exists at this point, because
                                            ' both branches above add it when it is missing.
                                            WriteLog(True, "DEBUG: Checking Required Fields for " & docProfileFields("class"))
                                        End If

                                        '-------------------------------------------------------------------------------------------------
                                        ' use rest api GET document class properties
                                        '-------------------------------------------------------------------------------------------------
                                        apifunction = customerendpoint + "/libraries/" + library + "/classes/" + docProfileFields("class")
                                        classobj = CachedRestGet(apifunction, bolAborted)
                                        If bolAborted Then
                                            bolProcessing = False
                                            success = False
                                            Return success
                                        End If

                                        ' If the class reply is Nothing or has no data, neither
                                        ' the subclass nor the required-field checks run, and the
                                        ' upload goes ahead with the profile as built.
                                        If classobj IsNot Nothing Then
                                            If classobj.containskey("data") Then
                                                classobj = classobj("data")
                                                If classobj.containskey("subclass_required") Then
                                                    ' Subclass fallback order: the caller's profile,
                                                    ' then the folder's profile subclass, then the sub
                                                    ' class box. If all three are empty, the import is
                                                    ' flagged to abort and the loop still continues.
                                                    If classobj("subclass_required") = True Then
                                                        'check if doc subclass is specified in dictionary
                                                        If Not docProfileFields.ContainsKey("subclass") Then
                                                            If folderobj.containskey("profile") AndAlso folderobj("profile").containskey("subclass") Then
                                                                'add sub class default
                                                                docProfileFields.Add("subclass", folderobj("profile")("subclass"))
                                                            Else
                                                                If cbDocSubClass.Text <> "" Then
                                                                    ' The combo box value is used only when the folder
                                                                    ' profile carries no subclass.
                                                                    docProfileFields.Add("subclass", cbDocSubClass.Text)
                                                                Else
                                                                    WriteLog(bolLog, "ERROR: Unable to set required field subclass, aborting import")
                                                                    Call WriteException("ERROR: Unable to set required field subclass, aborting import")
                                                                    nimportfailureaction = True
                                                                End If
                                                            End If
                                                        End If
                                                    End If
                                                End If

                                                ' required_fields is enumerated late-bound. Its
                                                ' entries must be strings for the lower-casing and
                                                ' log concatenation below to work.
                                                If classobj.containskey("required_fields") Then
                                                    classobj = classobj("required_fields")

                                                    ' Cycle through the document class to determine required fields

                                                    For Each requiredfield In classobj

                                                        ' Reset per entry so that a folder-profile hit for
                                                        ' one field does not suppress the workspace lookup
                                                        ' for the next.
                                                        valid_required_field = False
                                                        If chkDebug.Checked Then
                                                            WriteLog(True, "DEBUG: Required Field " & requiredfield)
                                                        End If


                                                        ' Entries are lower-cased before matching, so
                                                        ' "CUSTOM3" reaches the custom3 case. Only custom1
                                                        ' to custom12, custom29 and custom30 have cases.
                                                        ' Other required names are not filled here, and a
                                                        ' name listed twice finds its key already present
                                                        ' the second time.
                                                        Select Case requiredfield.tolower

                                                            ' Every handled field follows the same order: keep a
                                                            ' value already in docProfileFields, else copy the
                                                            ' folder profile's value, else copy a top-level key
                                                            ' of the workspace object, else log and flag the
                                                            ' failure.
                                                            Case "custom1"
                                                                ' If custom1 field is a required field, then check that it has been specified in the dictionary, populate with default etc
                                                                If Not docProfileFields.ContainsKey("custom1") Then
                                                                    'If doc class custom1 is not specified in dictionary, then check the folder profile
                                                                    If folderobj.containskey("profile") Then
                                                                        If folderobj("profile").containskey("custom1") Then
                                                                            ' The folder value is converted to String on entry
                                                                            ' into this string dictionary under late binding, so
                                                                            ' a JSON number such as 5 is stored as "5".
                                                                            docProfileFields.Add("custom1", folderobj("profile")("custom1"))
                                                                            ' Marks the folder-profile hit, so the workspace
                                                                            ' lookup below is skipped for this field.
                                                                            valid_required_field = True
                                                                        End If
                                                                    End If

                                                                    'If not specified in the folder profile, then check the workspace
                                                                    If valid_required_field = False Then
                                                                        If workspaceobj IsNot Nothing Then
                                                                            If workspaceobj.containskey("custom1") Then
                                                                                ' The workspace value is read from workspaceobj
                                                                                ' itself, not from a profile sub-object as it is for
                                                                                ' the folder.
                                                                                docProfileFields.Add("custom1", workspaceobj("custom1"))
                                                                            Else
                                                                                ' A workspace without this key means no source can
                                                                                ' fill the field, so the flag is raised and the
                                                                                ' remaining fields are still checked.
                                                                                WriteLog(bolLog, "ERROR: Unable to set required field custom1, aborting import")
                                                                                Call WriteException("ERROR: Unable to set required field custom1, aborting import")
                                                                                nimportfailureaction = True
                                                                            End If
                                                                        Else
                                                                            ' workspaceobj is Nothing when its lookup failed or
                                                                            ' returned no data, so it cannot be consulted at
                                                                            ' all.
                                                                            WriteLog(bolLog, "ERROR: Unable to set required field custom1, aborting import")
                                                                            Call WriteException("ERROR: Unable to set required field custom1, aborting import")
                                                                            nimportfailureaction = True
                                                                        End If
                                                                    End If
                                                                End If


                                                            Case "custom2"
                                                                ' Same lookup chain as custom1, with the key
                                                                ' custom2. A value already supplied by a csv row or
                                                                ' the caller leaves this block untouched.
                                                                If Not docProfileFields.ContainsKey("custom2") Then
                                                                    'If doc class custom2 is not specified in dictionary, then check the folder profile
                                                                    If folderobj.containskey("profile") Then
                                                                        If folderobj("profile").containskey("custom2") Then
                                                                            ' Copied into the profile only when the folder's
                                                                            ' profile dictionary actually carries custom2.
                                                                            docProfileFields.Add("custom2", folderobj("profile")("custom2"))
                                                                            valid_required_field = True
                                                                        End If
                                                                    End If

                                                                    'If not specified in the folder profile, then check the workspace
                                                                    If valid_required_field = False Then
                                                                        If workspaceobj IsNot Nothing Then
                                                                            If workspaceobj.containskey("custom2") Then
                                                                                ' Workspace fallback for custom2, taken from the
                                                                                ' workspace object's top-level key.
                                                                                docProfileFields.Add("custom2", workspaceobj("custom2"))
                                                                            Else
                                                                                WriteLog(bolLog, "ERROR: Unable to set required field custom2, aborting import")
                                                                                Call WriteException("ERROR: Unable to set required field custom2, aborting import")
                                                                                nimportfailureaction = True
                                                                            End If
                                                                        Else
                                                                            WriteLog(bolLog, "ERROR: Unable to set required field custom2, aborting import")
                                                                            Call WriteException("ERROR: Unable to set required field custom2, aborting import")
                                                                            nimportfailureaction = True
                                                                        End If
                                                                    End If
                                                                End If


                                                            Case "custom3"
                                                                ' custom3 follows the same profile, folder,
                                                                ' workspace order. For example, when it is absent
                                                                ' from the row and the folder profile but present on
                                                                ' the workspace, the workspace value is sent.
                                                                If Not docProfileFields.ContainsKey("custom3") Then
                                                                    'If doc class custom3 is not specified in dictionary, then check the folder profile
                                                                    If folderobj.containskey("profile") Then
                                                                        If folderobj("profile").containskey("custom3") Then
                                                                            docProfileFields.Add("custom3", folderobj("profile")("custom3"))
                                                                            valid_required_field = True
                                                                        End If
                                                                    End If

                                                                    'If not specified in the folder profile, then check the workspace
                                                                    If valid_required_field = False Then
                                                                        If workspaceobj IsNot Nothing Then
                                                                            If workspaceobj.containskey("custom3") Then
                                                                                ' A workspace value for custom3 is used only after
                                                                                ' the folder profile had none.
                                                                                docProfileFields.Add("custom3", workspaceobj("custom3"))
                                                                            Else
                                                                                WriteLog(bolLog, "ERROR: Unable to set required field custom3, aborting import")
                                                                                Call WriteException("ERROR: Unable to set required field custom3, aborting import")
                                                                                nimportfailureaction = True
                                                                            End If
                                                                        Else
                                                                            WriteLog(bolLog, "ERROR: Unable to set required field custom3, aborting import")
                                                                            Call WriteException("ERROR: Unable to set required field custom3, aborting import")
                                                                            nimportfailureaction = True
                                                                        End If
                                                                    End If

                                                                End If


                                                            Case "custom4"
                                                                ' custom4 uses the same chain. Each missing source
                                                                ' writes both a log line and an exception node
                                                                ' before setting the abort flag.
                                                                If Not docProfileFields.ContainsKey("custom4") Then
                                                                    'If doc class custom4 is not specified in dictionary, then check the folder profile
                                                                    If folderobj.containskey("profile") Then
                                                                        If folderobj("profile").containskey("custom4") Then
                                                                            docProfileFields.Add("custom4", folderobj("profile")("custom4"))
                                                                            valid_required_field = True
                                                                        End If
                                                                    End If

                                                                    'If not specified in the folder profile, then check the workspace
                                                                    If valid_required_field = False Then
                                                                        If workspaceobj IsNot Nothing Then
                                                                            If workspaceobj.containskey("custom4") Then
                                                                                docProfileFields.Add("custom4", workspaceobj("custom4"))
                                                                            Else
                                                                                WriteLog(bolLog, "ERROR: Unable to set required field custom4, aborting import")
                                                                                Call WriteException("ERROR: Unable to set required field custom4, aborting import")
                                                                                nimportfailureaction = True
                                                                            End If
                                                                        Else
                                                                            WriteLog(bolLog, "ERROR: Unable to set required field custom4, aborting import")
                                                                            Call WriteException("ERROR: Unable to set required field custom4, aborting import")
                                                                            nimportfailureaction = True
                                                                        End If
                                                                    End If

                                                                End If


                                                            Case "custom5"
                                                                ' custom5 uses the same three-source chain. Values
                                                                ' found anywhere are stored under the exact
                                                                ' lower-case key custom5.
                                                                If Not docProfileFields.ContainsKey("custom5") Then
                                                                    'If doc class custom5 is not specified in dictionary, then check the folder profile
                                                                    If folderobj.containskey("profile") Then
                                                                        If folderobj("profile").containskey("custom5") Then
                                                                            docProfileFields.Add("custom5", folderobj("profile")("custom5"))
                                                                            valid_required_field = True
                                                                        End If
                                                                    End If

                                                                    'If not specified in the folder profile, then check the workspace
                                                                    If valid_required_field = False Then
                                                                        If workspaceobj IsNot Nothing Then
                                                                            If workspaceobj.containskey("custom5") Then
                                                                                docProfileFields.Add("custom5", workspaceobj("custom5"))
                                                                            Else
                                                                                WriteLog(bolLog, "ERROR: Unable to set required field custom5, aborting import")
                                                                                Call WriteException("ERROR: Unable to set required field custom5, aborting import")
                                                                                nimportfailureaction = True
                                                                            End If
                                                                        Else
                                                                            WriteLog(bolLog, "ERROR: Unable to set required field custom5, aborting import")
                                                                            Call WriteException("ERROR: Unable to set required field custom5, aborting import")
                                                                            nimportfailureaction = True
                                                                        End If
                                                                    End If
                                                                End If


                                                            Case "custom6"
                                                                ' custom6 uses the same chain. The abort flag is
                                                                ' never cleared once set, so one missing field is
                                                                ' enough to stop the upload.
                                                                If Not docProfileFields.ContainsKey("custom6") Then
                                                                    'If doc class custom6 is not specified in dictionary, then check the folder profile
                                                                    If folderobj.containskey("profile") Then
                                                                        If folderobj("profile").containskey("custom6") Then
                                                                            docProfileFields.Add("custom6", folderobj("profile")("custom6"))
                                                                            valid_required_field = True
                                                                        End If
                                                                    End If

                                                                    'If not specified in the folder profile, then check the workspace
                                                                    If valid_required_field = False Then
                                                                        If workspaceobj IsNot Nothing Then
                                                                            If workspaceobj.containskey("custom6") Then
                                                                                docProfileFields.Add("custom6", workspaceobj("custom6"))
                                                                            Else
                                                                                WriteLog(bolLog, "ERROR: Unable to set required field custom6, aborting import")
                                                                                Call WriteException("ERROR: Unable to set required field custom6, aborting import")
                                                                                nimportfailureaction = True
                                                                            End If
                                                                        Else
                                                                            WriteLog(bolLog, "ERROR: Unable to set required field custom6, aborting import")
                                                                            Call WriteException("ERROR: Unable to set required field custom6, aborting import")
                                                                            nimportfailureaction = True
                                                                        End If
                                                                    End If
                                                                End If


                                                            Case "custom7"
                                                                ' custom7 uses the same chain. A key present in the
                                                                ' caller's profile is kept even when its value is
                                                                ' empty.
                                                                If Not docProfileFields.ContainsKey("custom7") Then
                                                                    'If doc class custom7 is not specified in dictionary, then check the folder profile
                                                                    If folderobj.containskey("profile") Then
                                                                        If folderobj("profile").containskey("custom7") Then
                                                                            docProfileFields.Add("custom7", folderobj("profile")("custom7"))
                                                                            valid_required_field = True
                                                                        End If
                                                                    End If

                                                                    'If not specified in the folder profile, then check the workspace
                                                                    If valid_required_field = False Then
                                                                        If workspaceobj IsNot Nothing Then
                                                                            If workspaceobj.containskey("custom7") Then
                                                                                docProfileFields.Add("custom7", workspaceobj("custom7"))
                                                                            Else
                                                                                WriteLog(bolLog, "ERROR: Unable to set required field custom7, aborting import")
                                                                                Call WriteException("ERROR: Unable to set required field custom7, aborting import")
                                                                                nimportfailureaction = True
                                                                            End If
                                                                        Else
                                                                            WriteLog(bolLog, "ERROR: Unable to set required field custom7, aborting import")
                                                                            Call WriteException("ERROR: Unable to set required field custom7, aborting import")
                                                                            nimportfailureaction = True
                                                                        End If
                                                                    End If

                                                                End If


                                                            Case "custom8"
                                                                ' custom8 uses the same chain. Folder values take
                                                                ' priority over workspace values.
                                                                If Not docProfileFields.ContainsKey("custom8") Then
                                                                    'If doc class custom8 is not specified in dictionary, then check the folder profile
                                                                    If folderobj.containskey("profile") Then
                                                                        If folderobj("profile").containskey("custom8") Then
                                                                            docProfileFields.Add("custom8", folderobj("profile")("custom8"))
                                                                            valid_required_field = True
                                                                        End If
                                                                    End If

                                                                    'If not specified in the folder profile, then check the workspace
                                                                    If valid_required_field = False Then
                                                                        If workspaceobj IsNot Nothing Then
                                                                            If workspaceobj.containskey("custom8") Then
                                                                                docProfileFields.Add("custom8", workspaceobj("custom8"))
                                                                            Else
                                                                                WriteLog(bolLog, "ERROR: Unable to set required field custom8, aborting import")
                                                                                Call WriteException("ERROR: Unable to set required field custom8, aborting import")
                                                                                nimportfailureaction = True
                                                                            End If
                                                                        Else
                                                                            WriteLog(bolLog, "ERROR: Unable to set required field custom8, aborting import")
                                                                            Call WriteException("ERROR: Unable to set required field custom8, aborting import")
                                                                            nimportfailureaction = True
                                                                        End If

                                                                    End If

                                                                End If


                                                            Case "custom9"
                                                                ' custom9 uses the same chain. Failure here is
                                                                ' logged but does not stop the loop.
                                                                If Not docProfileFields.ContainsKey("custom9") Then
                                                                    'If doc class custom9 is not specified in dictionary, then check the folder profile
                                                                    If folderobj.containskey("profile") Then
                                                                        If folderobj("profile").containskey("custom9") Then
                                                                            docProfileFields.Add("custom9", folderobj("profile")("custom9"))
                                                                            valid_required_field = True
                                                                        End If
                                                                    End If

                                                                    'If not specified in the folder profile, then check the workspace
                                                                    If valid_required_field = False Then
                                                                        If workspaceobj IsNot Nothing Then
                                                                            If workspaceobj.containskey("custom9") Then
                                                                                docProfileFields.Add("custom9", workspaceobj("custom9"))
                                                                            Else
                                                                                WriteLog(bolLog, "ERROR: Unable to set required field custom9, aborting import")
                                                                                Call WriteException("ERROR: Unable to set required field custom9, aborting import")
                                                                                nimportfailureaction = True
                                                                            End If
                                                                        Else
                                                                            WriteLog(bolLog, "ERROR: Unable to set required field custom9, aborting import")
                                                                            Call WriteException("ERROR: Unable to set required field custom9, aborting import")
                                                                            nimportfailureaction = True
                                                                        End If

                                                                    End If

                                                                End If


                                                            Case "custom10"
                                                                ' custom10 uses the same chain. Failure here is
                                                                ' logged, and the loop goes on to the next required
                                                                ' entry.
                                                                If Not docProfileFields.ContainsKey("custom10") Then
                                                                    'If doc class custom10 is not specified in dictionary, then check the folder profile
                                                                    If folderobj.containskey("profile") Then
                                                                        If folderobj("profile").containskey("custom10") Then
                                                                            docProfileFields.Add("custom10", folderobj("profile")("custom10"))
                                                                            valid_required_field = True
                                                                        End If
                                                                    End If

                                                                    'If not specified in the folder profile, then check the workspace
                                                                    If valid_required_field = False Then
                                                                        If workspaceobj IsNot Nothing Then
                                                                            If workspaceobj.containskey("custom10") Then
                                                                                docProfileFields.Add("custom10", workspaceobj("custom10"))
                                                                            Else
                                                                                WriteLog(bolLog, "ERROR: Unable to set required field custom10, aborting import")
                                                                                Call WriteException("ERROR: Unable to set required field custom10, aborting import")
                                                                                nimportfailureaction = True
                                                                            End If
                                                                        Else
                                                                            WriteLog(bolLog, "ERROR: Unable to set required field custom10, aborting import")
                                                                            Call WriteException("ERROR: Unable to set required field custom10, aborting import")
                                                                            nimportfailureaction = True
                                                                        End If

                                                                    End If

                                                                End If


                                                            Case "custom11"
                                                                ' custom11 uses the same chain, with folder profile
                                                                ' before workspace.
                                                                If Not docProfileFields.ContainsKey("custom11") Then
                                                                    'If doc class custom11 is not specified in dictionary, then check the folder profile
                                                                    If folderobj.containskey("profile") Then
                                                                        If folderobj("profile").containskey("custom11") Then
                                                                            docProfileFields.Add("custom11", folderobj("profile")("custom11"))
                                                                            valid_required_field = True
                                                                        End If
                                                                    End If

                                                                    'If not specified in the folder profile, then check the workspace
                                                                    If valid_required_field = False Then
                                                                        If workspaceobj IsNot Nothing Then
                                                                            If workspaceobj.containskey("custom11") Then
                                                                                docProfileFields.Add("custom11", workspaceobj("custom11"))
                                                                            Else
                                                                                WriteLog(bolLog, "ERROR: Unable to set required field custom11, aborting import")
                                                                                Call WriteException("ERROR: Unable to set required field custom11, aborting import")
                                                                                nimportfailureaction = True
                                                                            End If
                                                                        Else
                                                                            WriteLog(bolLog, "ERROR: Unable to set required field custom11, aborting import")
                                                                            Call WriteException("ERROR: Unable to set required field custom11, aborting import")
                                                                            nimportfailureaction = True
                                                                        End If

                                                                    End If

                                                                End If


                                                            Case "custom12"
                                                                ' custom12 is the last of the consecutive numbered
                                                                ' fields handled here. Required fields numbered 13
                                                                ' to 28 fall through without any action.
                                                                If Not docProfileFields.ContainsKey("custom12") Then
                                                                    'If doc class custom12 is not specified in dictionary, then check the folder profile
                                                                    If folderobj.containskey("profile") Then
                                                                        If folderobj("profile").containskey("custom12") Then
                                                                            docProfileFields.Add("custom12", folderobj("profile")("custom12"))
                                                                            valid_required_field = True
                                                                        End If
                                                                    End If

                                                                    'If not specified in the folder profile, then check the workspace
                                                                    If valid_required_field = False Then
                                                                        If workspaceobj IsNot Nothing Then
                                                                            If workspaceobj.containskey("custom12") Then
                                                                                docProfileFields.Add("custom12", workspaceobj("custom12"))
                                                                            Else
                                                                                WriteLog(bolLog, "ERROR: Unable to set required field custom12, aborting import")
                                                                                Call WriteException("ERROR: Unable to set required field custom12, aborting import")
                                                                                nimportfailureaction = True
                                                                            End If
                                                                        Else
                                                                            WriteLog(bolLog, "ERROR: Unable to set required field custom12, aborting import")
                                                                            Call WriteException("ERROR: Unable to set required field custom12, aborting import")
                                                                            nimportfailureaction = True
                                                                        End If

                                                                    End If

                                                                End If

                                                            Case "custom29"
                                                                ' custom29 uses the same lookup chain as the
                                                                ' lower-numbered fields.
                                                                If Not docProfileFields.ContainsKey("custom29") Then
                                                                    'If doc class custom29 is not specified in dictionary, then check the folder profile
                                                                    If folderobj.containskey("profile") Then
                                                                        If folderobj("profile").containskey("custom29") Then
                                                                            docProfileFields.Add("custom29", folderobj("profile")("custom29"))
                                                                            valid_required_field = True
                                                                        End If
                                                                    End If

                                                                    'If not specified in the folder profile, then check the workspace
                                                                    If valid_required_field = False Then
                                                                        If workspaceobj IsNot Nothing Then
                                                                            If workspaceobj.containskey("custom29") Then
                                                                                docProfileFields.Add("custom29", workspaceobj("custom29"))
                                                                            Else
                                                                                WriteLog(bolLog, "ERROR: Unable to set required field custom29, aborting import")
                                                                                Call WriteException("ERROR: Unable to set required field custom29, aborting import")
                                                                                nimportfailureaction = True
                                                                            End If
                                                                        Else
                                                                            WriteLog(bolLog, "ERROR: Unable to set required field custom29, aborting import")
                                                                            Call WriteException("ERROR: Unable to set required field custom29, aborting import")
                                                                            nimportfailureaction = True
                                                                        End If
                                                                    End If
                                                                End If

                                                            Case "custom30"
                                                                ' custom30 uses the same lookup chain. It is the
                                                                ' final field case before the loop moves on to the
                                                                ' next entry.
                                                                If Not docProfileFields.ContainsKey("custom30") Then
                                                                    'If doc class custom30 is not specified in dictionary, then check the folder profile
                                                                    If folderobj.containskey("profile") Then
                                                                        If folderobj("profile").containskey("custom30") Then
                                                                            docProfileFields.Add("custom30", folderobj("profile")("custom30"))
                                                                            valid_required_field = True
                                                                        End If
                                                                    End If

                                                                    'If not specified in the folder profile, then check the workspace
                                                                    If valid_required_field = False Then
                                                                        If workspaceobj IsNot Nothing Then
                                                                            If workspaceobj.containskey("custom30") Then
                                                                                docProfileFields.Add("custom30", workspaceobj("custom30"))
                                                                            Else
                                                                                WriteLog(bolLog, "ERROR: Unable to set required field custom30, aborting import")
                                                                                Call WriteException("ERROR: Unable to set required field custom30, aborting import")
                                                                                nimportfailureaction = True
                                                                            End If
                                                                        Else
                                                                            WriteLog(bolLog, "ERROR: Unable to set required field custom30, aborting import")
                                                                            Call WriteException("ERROR: Unable to set required field custom30, aborting import")
                                                                            nimportfailureaction = True
                                                                        End If
                                                                    End If

                                                                End If

                                                        End Select

                                                    Next
                                                End If
                                            End If

                                        End If

                                        ' Sent as a top-level boolean next to doc_profile in the
                                        ' JSON body, not as part of the profile.
                                        If Not docUpdateProfileFields.ContainsKey("warnings_for_required_and_disabled_fields") Then
                                            docUpdateProfileFields.Add("warnings_for_required_and_disabled_fields", True)
                                        End If

                                        ' All required-field failures are gathered before this
                                        ' single test, so one abort row covers any number of
                                        ' missing fields, and no request is sent.
                                        If nimportfailureaction = False Then

                                            ' is this import type a Supervised Import?
                                            If chkSupervisedImport.Checked Then
                                                ' build the correct API and profile for a supervised import
                                                apifunction = customerendpoint + "/libraries/" + library + "/folders/" + folderid + "/documents/supervised"
                                                'Set the doc create and edit date (use file creation and modification date)
                                                If Not docProfileFields.ContainsKey("create_date") Then
                                                    ' Supervised imports also send create_date and
                                                    ' edit_date when the caller gave none. These come
                                                    ' from the raw file times, without the clamp applied
                                                    ' to the file_ date fields above.
                                                    docProfileFields.Add("create_date", sourcefile.CreationTime.ToString("o"))
                                                End If

                                                If Not docProfileFields.ContainsKey("edit_date") Then
                                                    docProfileFields.Add("edit_date", sourcefile.LastWriteTime.ToString("o"))
                                                End If

                                                ' versionimporttype 1 keeps a caller-chosen number
                                                ' and version. For example, docnum 1234 and version
                                                ' 2 are stored as "1234" and "2" in the string
                                                ' profile. Any other value requests a newly assigned
                                                ' document number.
                                                If versionimporttype = 1 Then
                                                    'specify doc num 
                                                    If Not docUpdateProfileFields.ContainsKey("supervised_import_type") Then docUpdateProfileFields.Add("supervised_import_type", "specify_doc_num")
                                                    If Not docProfileFields.ContainsKey("document_number") Then docProfileFields.Add("document_number", docnum)
                                                    If Not docProfileFields.ContainsKey("version") Then docProfileFields.Add("version", version)
                                                    ' The extension is sent without its dot, e.g.
                                                    ' "docx", in both supervised variants.
                                                    If Not docProfileFields.ContainsKey("extension") Then docProfileFields.Add("extension", subdir)

                                                Else
                                                    'Next version - a new document number is assigned
                                                    If Not docUpdateProfileFields.ContainsKey("supervised_import_type") Then docUpdateProfileFields.Add("supervised_import_type", "new_doc_num")
                                                    If Not docProfileFields.ContainsKey("extension") Then docProfileFields.Add("extension", subdir)

                                                End If

                                            Else
                                                ' Non-supervised imports post to the folder's plain
                                                ' documents endpoint and send no create_date,
                                                ' edit_date or supervised type.
                                                apifunction = customerendpoint + "/libraries/" + library + "/folders/" + folderid + "/documents"
                                            End If

                                            ' we are finally ready to import the file!
                                            ' Add the doc profile to the request body
                                            docUpdateProfileFields.Add("doc_profile", docProfileFields)

                                            '------------------------------------------------------------------------------------------------------------------
                                            'If the system is set to debug, log all the required fields for the user
                                            '------------------------------------------------------------------------------------------------------------------
                                            Try
                                                ' Debug output lists the body keys except
                                                ' doc_profile, whose dictionary value would print
                                                ' only its type name, then each profile pair. Any
                                                ' error in this logging is swallowed so it can never
                                                ' stop the upload.
                                                If chkDebug.Checked Then
                                                    WriteLog(True, "DEBUG: File Import Endpoint = " & apifunction)
                                                    WriteLog(True, "DEBUG: Importing file " + filepath)

                                                    For i = 0 To docUpdateProfileFields.Keys.Count - 1
                                                        If docUpdateProfileFields.Keys(i) <> "doc_profile" Then
                                                            WriteLog(True, "DEBUG: " & docUpdateProfileFields.Keys(i).ToString() & "|" & docUpdateProfileFields.Values(i).ToString())
                                                        End If
                                                    Next

                                                    For i = 0 To docProfileFields.Keys.Count - 1
                                                        WriteLog(True, "DEBUG: (doc_profile) " & docProfileFields.Keys(i).ToString() & "|" & docProfileFields.Values(i).ToString())
                                                    Next

                                                End If

                                            Catch ex As System.Exception
                                                ' Catch debugcode error
                                            End Try

                                            ' The boundary is ten dashes plus the current tick
                                            ' count in lower-case hex, so each request gets a
                                            ' different marker. Each part starts with CRLF, two
                                            ' dashes and the boundary; the body ends with the same
                                            ' marker followed by two more dashes and a CRLF.
                                            Dim boundary As String = String.Format("----------{0}", DateTime.Now.Ticks.ToString("x"))
                                            Dim separator As String = String.Format(vbCrLf + "--{0}" + vbCrLf, boundary)
                                            Dim enddelimiter As String = String.Format(vbCrLf + "--{0}--" + vbCrLf, boundary)


                                            ' Refresh Token if expired
                                            RefreshToken()

                                            ' Create the http request object.
                                            Dim httprequest As HttpWebRequest = WebRequest.CreateHttp(apifunction)
                                            ' txtTimeout holds seconds, e.g. "120" gives 120000
                                            ' ms, and non-numeric text throws into the outer
                                            ' handler. The streaming branch below then replaces
                                            ' this value with Infinite.
                                            httprequest.Timeout = txtTimeout.Text * 1000

                                            ' Set request fields.
                                            httprequest.Method = "POST"
                                            httprequest.Accept = "application/json"
                                            httprequest.KeepAlive = True
                                            ' RefreshToken runs just before this line, so the
                                            ' header carries the token as it stands after any
                                            ' refresh.
                                            httprequest.Headers("X-Auth-Token") = x_auth_token
                                            ' The header's boundary must be the same text used in
                                            ' separator and enddelimiter, or the server cannot
                                            ' split the parts.
                                            httprequest.ContentType = String.Format("multipart/form-data; boundary={0}", boundary)

                                            ' Construct the form data for the message.
                                            Dim stringbuilder As New StringBuilder
                                            stringbuilder.Append(separator)
                                            ' The first part carries the JSON body under the name
                                            ' profile. The separator before it already supplies
                                            ' the leading CRLF and boundary line.
                                            stringbuilder.Append("Content-Disposition: form-data;name=""profile"";Content-Type=""application/json""" + vbCrLf)
                                            stringbuilder.Append("charset=utf-8" + vbCrLf)
                                            stringbuilder.Append("Content-Transfer-Encoding: 8bit" + vbCrLf)
                                            stringbuilder.Append(vbCrLf)
                                            ' Json.NET writes the nested dictionaries as one
                                            ' object, with the flags at top level and doc_profile
                                            ' as an inner object of string pairs.
                                            stringbuilder.Append(Newtonsoft.Json.JsonConvert.SerializeObject(docUpdateProfileFields))
                                            stringbuilder.Append(separator)
                                            ' The file part is named myFile and carries only the
                                            ' file name without its folder path. The raw bytes
                                            ' follow the blank line appended next.
                                            stringbuilder.Append(String.Format("Content-Disposition: form-data;name =""myFile"";filename=""{0}""" + vbCrLf, Path.GetFileName(filepath)))
                                            stringbuilder.Append("Content-Type: application/octet-stream;charset=ISO-8859-1" + vbCrLf)
                                            stringbuilder.Append(vbCrLf)

                                            Dim useFileStreamUpload As Boolean = True
                                            If useFileStreamUpload Then

                                                'Start rewrite November 2021
                                                '- Expect 100 continue causes slower upload transfer rates, so set Expect100Continue = False on the service point
                                                '- Write the file header to the stream
                                                '- Write the file content to the stream via a file stream with a larger buffer size than standard
                                                '- All requests send the Content-Length header to the endpoint with the value set to the total message length,
                                                '- so that web application firewalls will not block requests and
                                                '- servers that verify both the request and the response against the Content-Length will not reject the message.
                                                Dim max_upload_buffer_size As Integer = 1024 * 1024 * 1.25
                                                ' Header and trailer text are encoded as UTF-8, so
                                                ' non-ASCII file names or profile values take more
                                                ' bytes than characters. The byte count, not the
                                                ' character count, goes into Content-Length.
                                                Dim enc As UTF8Encoding = New UTF8Encoding()

                                                httprequest.ContinueTimeout = -1
                                                ' With write buffering off, the body is not held in
                                                ' memory. This requires ContentLength to be set
                                                ' before GetRequestStream and the bytes written to
                                                ' equal it exactly.
                                                httprequest.AllowWriteStreamBuffering = False
                                                httprequest.AllowReadStreamBuffering = False
                                                httprequest.Timeout = System.Threading.Timeout.Infinite

                                                Dim strm As FileStream
                                                Dim filelength As Long
                                                ' The file stays open through either upload path and
                                                ' is released by the Finally block below, even when
                                                ' a write throws.
                                                strm = File.OpenRead(filepath)


                                                filelength = stringbuilder.Length + strm.Length + enddelimiter.Length
                                                ' Content-Length is the UTF-8 byte count of the
                                                ' header text, plus the file size, plus the trailer
                                                ' length, which is all ASCII so characters equal
                                                ' bytes. For example, a 500-byte header, a
                                                ' 2,000,000-byte file and a 40-character trailer
                                                ' give 2,000,540. The file must not change size
                                                ' during the upload.
                                                filelength = enc.GetBytes(stringbuilder.ToString).Length + strm.Length + enddelimiter.Length


                                                httprequest.ContentLength = filelength


                                                ' These apply to this request's service point.
                                                ' Without the 100-continue handshake the body starts
                                                ' right after the headers, and without Nagle small
                                                ' writes such as the header go out immediately.
                                                httprequest.ServicePoint.Expect100Continue = False
                                                httprequest.ServicePoint.UseNagleAlgorithm = False


                                                ' Debug details of timing
                                                bytesSentFromStream = filelength

                                                ' The stopwatch now measures from opening the
                                                ' request stream to finishing the last write.
                                                uploadtimer.Restart()

                                                Try

                                                    ' Disposing the request stream at End Using
                                                    ' completes the body before GetResponse is called
                                                    ' further down.
                                                    Using requestStream As Stream = httprequest.GetRequestStream()

                                                        requestStream.WriteTimeout = System.Threading.Timeout.Infinite
                                                        requestStream.ReadTimeout = System.Threading.Timeout.Infinite

                                                        ' The header bytes are computed once and either
                                                        ' merged into one buffer or written first in the
                                                        ' block path.
                                                        Dim msgbytes() As Byte = enc.GetBytes(stringbuilder.ToString)

                                                        ' SingleWriteUploadLimit sets the size at or below
                                                        ' which the whole body goes out in one Write call.
                                                        ' Larger files use the double-buffered loop.
                                                        If (strm.Length <= SingleWriteUploadLimit) Then
                                                            ' File fits in one write; slightly quicker to write the header, read the file and trailer into a single buffer and write that buffer

                                                            ' Read the file into a buffer that we will then send
                                                            Dim content(CInt(strm.Length) - 1) As Byte
                                                            Dim bytesRead As Integer = 0

                                                            ' Read can return fewer bytes than requested, so it
                                                            ' loops until the buffer is full or a zero-byte read
                                                            ' signals end of file.
                                                            While bytesRead < content.Length
                                                                Dim currentbytesread = strm.Read(content, bytesRead, content.Length - bytesRead)
                                                                If currentbytesread = 0 Then Exit While
                                                                bytesRead = bytesRead + currentbytesread
                                                            End While

                                                            Dim enddelimterbytes() As Byte = enc.GetBytes(enddelimiter)
                                                            ' The combined buffer is sized from the bytes
                                                            ' actually read. For example, a 500-byte header,
                                                            ' 10,000 content bytes and a 40-byte trailer give
                                                            ' 10,540 bytes, with content at offset 500 and the
                                                            ' trailer at 10,500.
                                                            Dim headercontentenddelimterbytes(msgbytes.Length + bytesRead + enddelimterbytes.Length - 1) As Byte

                                                            System.Buffer.BlockCopy(msgbytes, 0, headercontentenddelimterbytes, 0, msgbytes.Length)
                                                            System.Buffer.BlockCopy(content, 0, headercontentenddelimterbytes, msgbytes.Length, bytesRead)
                                                            System.Buffer.BlockCopy(enddelimterbytes, 0, headercontentenddelimterbytes, msgbytes.Length + bytesRead, enddelimterbytes.Length)

                                                            requestStream.Write(headercontentenddelimterbytes, 0, headercontentenddelimterbytes.Length)

                                                            ' The row jumps straight to 100% because nothing is
                                                            ' reported during a single write.
                                                            progresslvi.Text = "100% " & humanreadablestatus

                                                            strm.Close()

                                                            ' Recorded here so the later timing log separates
                                                            ' the send time from the server's response time.
                                                            firstByteSendMS = uploadtimer.ElapsedMilliseconds

                                                        Else
                                                            ' File is large, use a multi-block read/write with asynchronous read-ahead
                                                            requestStream.Write(msgbytes, 0, msgbytes.Length)

                                                            ' Two buffers of 1024 * 1024 * 1.25 = 1,310,720
                                                            ' bytes each; the Double product is converted to
                                                            ' Integer on assignment.
                                                            Dim cur_buffer(max_upload_buffer_size - 1) As Byte
                                                            Dim read_ahead_buffer(max_upload_buffer_size - 1) As Byte

                                                            ' Read the file in 1.25 MB chunks
                                                            Dim bytesRead As Integer
                                                            Dim allbytesread, totalreadondisk, totalwriteonnetwork As Long

                                                            allbytesread = 0

                                                            totalreadondisk = 0
                                                            totalwriteonnetwork = 0
                                                            Dim prev_percent As Integer = -1

                                                            Dim coreretimer As Stopwatch = Stopwatch.StartNew()
                                                            Dim priortimer As Long

                                                            ' Read the first buffer to prepare
                                                            priortimer = coreretimer.ElapsedMilliseconds
                                                            ' The first read is synchronous, so the loop always
                                                            ' starts with a full current buffer ready to send.
                                                            bytesRead = strm.Read(cur_buffer, 0, max_upload_buffer_size)
                                                            totalreadondisk = totalreadondisk + (coreretimer.ElapsedMilliseconds - priortimer)

                                                            ' While one buffer is written to the network,
                                                            ' ReadAsync fills the other; Result waits for it,
                                                            ' and then the buffers swap. For example, a
                                                            ' 3,000,000-byte file reads 1,310,720, 1,310,720 and
                                                            ' 378,560 bytes, then 0, which ends the loop.
                                                            While bytesRead > 0
                                                                ' We now have the previous buffer of data to stream to the network, start the read-ahead task
                                                                Dim readaheadresult As Task(Of Integer)
                                                                ' The read-ahead targets the buffer that is not
                                                                ' being written, and the swap happens only after the
                                                                ' read completes, so the two buffers are never in
                                                                ' use at the same time.
                                                                readaheadresult = strm.ReadAsync(read_ahead_buffer, 0, max_upload_buffer_size)

                                                                ' The request stream write is synchronous
                                                                priortimer = coreretimer.ElapsedMilliseconds
                                                                requestStream.Write(cur_buffer, 0, bytesRead)
                                                                ' The network wait is measured around the
                                                                ' synchronous write only; the disk wait is measured
                                                                ' separately around the Result call.
                                                                totalwriteonnetwork += coreretimer.ElapsedMilliseconds - priortimer
                                                                allbytesread = allbytesread + bytesRead
                                                                ' Integer division truncates. With 3,000,000 bytes,
                                                                ' 1,310,720 sent gives 43%, 2,621,440 gives 87%, and
                                                                ' all bytes give 100%. strm.Length is non-zero here
                                                                ' because zero-byte files were rejected earlier.
                                                                Dim percent As Integer = CInt(allbytesread * 100 \ strm.Length)
                                                                ' The row text is rewritten only when the whole
                                                                ' percentage changes, not on every block.
                                                                If percent <> prev_percent Then
                                                                    progresslvi.Text = percent.ToString & "% " & humanreadablestatus
                                                                    prev_percent = percent
                                                                End If
                                                                ' Lets the UI repaint between blocks. Other UI event
                                                                ' handlers can also run in the middle of the upload.
                                                                Application.DoEvents()

                                                                ' Await completion of the readahead
                                                                priortimer = coreretimer.ElapsedMilliseconds
                                                                ' Result blocks until the read-ahead finishes. Only
                                                                ' this wait counts toward the disk total, because
                                                                ' the read itself overlapped the network write.
                                                                bytesRead = readaheadresult.Result
                                                                totalreadondisk = totalreadondisk + (coreretimer.ElapsedMilliseconds - priortimer)

                                                                ' swap the buffers
                                                                Dim curbufferbackup As Byte()
                                                                ' After the swap, the freshly read data becomes
                                                                ' cur_buffer, and the old buffer is reused as the
                                                                ' next read-ahead target.
                                                                curbufferbackup = cur_buffer
                                                                cur_buffer = read_ahead_buffer
                                                                read_ahead_buffer = curbufferbackup
                                                            End While

                                                            ' Write the enddelimiter to the stream, required by the Multipart section of HTTPWebrequest
                                                            msgbytes = enc.GetBytes(enddelimiter)

                                                            ' The trailer is the final part of the declared
                                                            ' Content-Length. It must be written for the byte
                                                            ' count to match.
                                                            requestStream.Write(msgbytes, 0, msgbytes.Length)
                                                            strm.Close()
                                                            ' Math.Max enforces at least 1 ms, so the MB/s
                                                            ' division below never divides by zero.
                                                            Dim uploadtime As Double = Math.Max(coreretimer.ElapsedMilliseconds, 1) / 1000

                                                            ' Sizes use 1,048,576 bytes per MB. For example,
                                                            ' 3,000,000 bytes sent in 2.0 s logs 2.9 MB at 1.43
                                                            ' MB/s.
                                                            WriteLog(bolLog, "Upload stream: " & (allbytesread / 1048576).ToString("N1") & " MB in " & uploadtime.ToString("N1") & " s (" & (allbytesread / 1048576 / uploadtime).ToString("N2") & " MB/s) - waiting on network " & totalwriteonnetwork.ToString("N0") & " ms, waiting on disk " & totalreadondisk.ToString("N0") & " ms (" & fullfilepath & ")")
                                                            firstByteSendMS = uploadtimer.ElapsedMilliseconds

                                                        End If

                                                    End Using

                                                Catch ex As Exception
                                                    ' A write failure is logged but not rethrown.
                                                    ' Execution still continues to GetResponse below,
                                                    ' and its outcome decides the result.
                                                    WriteLog(bolLog, "ERROR: uploading " + fullfilepath + ": " + ex.Message)
                                                Finally
                                                    ' Runs after either upload path, including when a
                                                    ' write threw, so the source file is released before
                                                    ' any later deletion.
                                                    strm.Dispose()
                                                End Try

                                            Else

                                                'Original code retained for future reference, should the memory stream come into use again in the future
                                                'Memory stream rather than file stream creates a significant amount of iops
                                                Dim httprequeststream As MemoryStream = New MemoryStream()

                                                Dim msgbytes() As Byte
                                                msgbytes = System.Text.Encoding.Unicode.GetBytes(stringbuilder.ToString)
                                                httprequeststream.Write(msgbytes, 0, msgbytes.Length)

                                                Dim filestream As BinaryReader = New BinaryReader(File.OpenRead(filepath))
                                                msgbytes = filestream.ReadBytes(filestream.BaseStream.Length)
                                                httprequeststream.Write(msgbytes, 0, msgbytes.Length)

                                                msgbytes = System.Text.Encoding.Unicode.GetBytes(enddelimiter)
                                                httprequeststream.Write(msgbytes, 0, msgbytes.Length)

                                                ' Flush the content stream.
                                                httprequeststream.Flush()


                                                'Set the content length of the request
                                                httprequest.ContentLength = httprequeststream.Length

                                                'Write the request to the server
                                                Dim requestStream As Stream = httprequest.GetRequestStream()
                                                httprequeststream.WriteTo(requestStream)


                                                filestream.Close()

                                            End If


                                            ' send the file to the iManage Server
                                            Try
                                                ServicePointManager.Expect100Continue = True
                                                ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
                                                ' returncode is reset to "0" and keeps that value if
                                                ' the send fails with no HTTP response and without
                                                ' the connection-closed message.
                                                returncode = "0"

                                                'Send Request
                                                If chkDebug.Checked Then
                                                    WriteLog(True, "DEBUG: Endpoint=" + apifunction)
                                                End If


                                                ' Calculate upload latency
                                                uploadtimer.Restart()
                                                ' GetResponse returns only for success statuses;
                                                ' error statuses such as 429 or 500 raise a
                                                ' WebException that carries the response, handled
                                                ' below.
                                                rc = httprequest.GetResponse()
                                                WriteLog(bolLog, "Upload timing: " & (bytesSentFromStream \ 1024).ToString("N0") & " KB sent in " & firstByteSendMS.ToString("N0") + " ms, iManage responded after " & uploadtimer.ElapsedMilliseconds.ToString("N0") & " ms (" + fullfilepath + ")")

                                            Catch err As WebException
                                                ' Bad response from the server

                                                Dim errorresponse As HttpWebResponse = DirectCast(err.Response, HttpWebResponse)
                                                WriteLog(bolLog, "ERROR: Unable to import file " + fullfilepath)
                                                WriteException("ERROR: Unable to import file " + fullfilepath)
                                                WriteLog(bolLog, "ERROR: " + err.Message)
                                                WriteException("ERROR: " + err.Message)
                                                ' The status enum converts to its numeric text, e.g.
                                                ' TooManyRequests becomes "429", which is the value
                                                ' the check further down compares against.
                                                If errorresponse IsNot Nothing Then returncode = errorresponse.StatusCode
                                                ' This compares against one exact framework message.
                                                ' Any other wording keeps the status code, or "0"
                                                ' when there was no response.
                                                If err.Message = "The underlying connection was closed: An unexpected error occurred on a receive." Then
                                                    returncode = "-1"
                                                End If

                                                ' err.Response is Nothing when no HTTP response
                                                ' arrived, for example on a connection failure.
                                                Call TrafficOptimisation(err.Response)


                                                Dim responseString As String
                                                Dim httpResponse As HttpWebResponse = err.Response
                                                ' The error body is read in full and logged both to
                                                ' the log file and to the exception tree, and then
                                                ' the response is closed.
                                                If Not httpResponse Is Nothing Then
                                                    Using reader As StreamReader = New StreamReader(httpResponse.GetResponseStream())
                                                        responseString = reader.ReadToEnd()
                                                    End Using
                                                    WriteLog(bolLog, "ERROR: " + responseString)
                                                    WriteException("ERROR: " + responseString)
                                                    httpResponse.Close()
                                                End If

                                            End Try

                                            If rc IsNot Nothing Then
                                                ' A success status also becomes numeric text, e.g.
                                                ' "201". The email-duplicate branch below may later
                                                ' replace it with "200".
                                                returncode = rc.StatusCode

                                                Call TrafficOptimisation(rc)

                                                Try
                                                    sr = New StreamReader(rc.GetResponseStream, System.Text.Encoding.UTF8)
                                                    webtext = sr.ReadToEnd
                                                    sr.Close()
                                                Finally
                                                    ' The response is closed in Finally, even if reading
                                                    ' the body throws, and that exception then reaches
                                                    ' the outer handler.
                                                    rc.Close()
                                                End Try

                                                ' JavaScriptSerializer turns a JSON object into a
                                                ' Dictionary(Of String, Object). The late-bound
                                                ' containskey and indexer calls below depend on
                                                ' that.
                                                responseObj = New JavaScriptSerializer().Deserialize(Of Object)(webtext)
                                                ' Each successful reply moves token_expiry forward
                                                ' to now plus token_expires_seconds.
                                                token_expiry = DateAdd(DateInterval.Second, token_expires_seconds, Now())

                                            End If

                                            ' responseObj is assigned only after a reply was read.
                                            ' A failed send leaves it Nothing and leads to the 429
                                            ' or unknown-error branch.
                                            If responseObj IsNot Nothing Then


                                                ' A reply without data does nothing further: success
                                                ' stays False, the counters are unchanged, and the
                                                ' row keeps its last progress text.
                                                If responseObj.containskey("data") Then

                                                    responseObj = responseObj("data")
                                                    ' The caller receives the data object through the
                                                    ' ByRef parameter in every data case, including the
                                                    ' email-duplicate case.
                                                    newdocobj = responseObj

                                                    'count the duplicate email found in the library and increment the counter
                                                    If UseEmailProfile Then

                                                        'check if activity date information is not empty, it means the imported email is a duplicate

                                                        If responseObj.containskey("activity_date") Then
                                                            ' For .msg uploads, an activity_date in the reply
                                                            ' marks an email that already existed. It increments
                                                            ' the duplicate counter, returns False and forces
                                                            ' returncode to "200".
                                                            totalduplicatedocs += 1
                                                            ' A new row is added, so the original row keeps its
                                                            ' 100% or percentage text.
                                                            progresslvi = lvProgress.Items.Add("Duplicate email " & responseObj("id"))
                                                            ' ZIP uploads log the containing folder name and
                                                            ' docname instead of the path.
                                                            If importtype.ToUpper() = "ZIP" Then
                                                                WriteLog(bolLog, "Duplicate Email " & responseObj("database") & "." & responseObj("document_number") & " from ZIP folder " & foldername & ": " & docname)
                                                            Else
                                                                WriteLog(bolLog, "Duplicate Email " & responseObj("database") & "." & responseObj("document_number") & " " & filepath)
                                                            End If
                                                            progresslvi.ForeColor = Color.Gray
                                                            success = False
                                                            returncode = "200"

                                                        Else
                                                            'increment the counter for the imported document
                                                            progresslvi = lvProgress.Items.Add("Email imported " & responseObj("id"))
                                                            If importtype.ToUpper() = "ZIP" Then
                                                                WriteLog(bolLog, "Email imported " & responseObj("database") & "." & responseObj("document_number") & " from ZIP folder " & foldername & ": " & docname)
                                                            Else
                                                                WriteLog(bolLog, "Email imported " & responseObj("database") & "." & responseObj("document_number") & " " & fullfilepath)
                                                            End If
                                                            progresslvi.ForeColor = Color.Black
                                                            ' One of only two places where success becomes True,
                                                            ' each paired with an increment of
                                                            ' totalimporteddocs.
                                                            success = True
                                                            totalimporteddocs += 1

                                                        End If

                                                    Else
                                                        'increment the counter for the imported document
                                                        progresslvi = lvProgress.Items.Add("Document imported " & responseObj("id"))
                                                        If importtype.ToUpper() = "ZIP" Then
                                                            WriteLog(bolLog, "Document imported " & responseObj("database") & "." & responseObj("document_number") & " from ZIP folder " & foldername & ": " & docname)
                                                        Else
                                                            WriteLog(bolLog, "Document imported " & responseObj("database") & "." & responseObj("document_number") & " " & fullfilepath)
                                                        End If
                                                        progresslvi.ForeColor = Color.Black
                                                        ' Non-email documents with a data reply always count
                                                        ' as imported, with no duplicate test on the reply.
                                                        success = True
                                                        totalimporteddocs += 1

                                                    End If

                                                    ' Scrolls the list to the outcome row for this file.
                                                    progresslvi.EnsureVisible()

                                                    'Delete source file
                                                    If rbMove.Checked Then
                                                        Try
                                                            ' With Move selected, the source is deleted after
                                                            ' any reply that carries data, including the
                                                            ' server-reported duplicate email case. A delete
                                                            ' failure is logged and nested in the exception
                                                            ' tree, and success is unchanged.
                                                            File.Delete(filepath)
                                                            WriteLog(bolLog, "Source file deleted " + fullfilepath)
                                                            progresslvi = lvProgress.Items.Add("Source file deleted " + fullfilepath)
                                                            progresslvi.ForeColor = Color.BlueViolet
                                                            progresslvi.EnsureVisible()
                                                        Catch ex As Exception
                                                            WriteLog(bolLog, "ERROR: Unable to delete source file " + fullfilepath + " " + ex.Message)
                                                            Node = WriteException("Unable to delete source file " + fullfilepath)
                                                            Call WriteException(ex.Message, Node)
                                                        End Try
                                                    End If
                                                End If
                                            Else
                                                ' The 429 branch only reports the error and returns
                                                ' False. Codes "0", "-1" and any other status go to
                                                ' the unknown-error branch.
                                                If returncode = "429" Then

                                                    'Too many requests
                                                    progresslvi.Text = "429 Timeout encountered when importing file " + fullfilepath
                                                    progresslvi.ForeColor = Color.Red
                                                    progresslvi.EnsureVisible()
                                                    WriteLog(bolLog, "ERROR: 429 timeout error importing file " + fullfilepath)
                                                    WriteException("ERROR: 429 timout error importing file " + fullfilepath)
                                                    success = False

                                                Else
                                                    'Unknown error
                                                    progresslvi.Text = "Unknown error encountered when importing file " + fullfilepath
                                                    progresslvi.ForeColor = Color.Red
                                                    progresslvi.EnsureVisible()
                                                    WriteLog(bolLog, "ERROR: Unknown error importing file " + fullfilepath)
                                                    WriteException("ERROR: Unknown error importing file " + fullfilepath)
                                                    success = False

                                                End If
                                            End If

                                        Else
                                            'Invalid required field was detected
                                            progresslvi.Text = "Import aborted, required fields not found for doc class " + defaultclass + " " + filepath
                                            ' On a required-field abort nothing is sent,
                                            ' returncode keeps the value passed in, and the row
                                            ' names the class default and the path.
                                            progresslvi.ForeColor = Color.Red
                                            progresslvi.EnsureVisible()
                                            success = False

                                        End If

                                End Select '---- folder ----
                            Else
                                'duplicate found
                                totalduplicatedocs += 1
                                If importtype = "zip" Then
                                    ' duplicateobj comes from IsDuplicate or IsZipDuplicate and
                                    ' must carry database and document_number for these messages.
                                    ' The "zip" test is case-insensitive under Option Compare
                                    ' Text.
                                    progresslvi.Text = "Document not imported: Duplicate found " & duplicateobj("database") & "." & duplicateobj("document_number") & " from ZIP folder " & foldername & ": " & docname
                                    WriteLog(bolLog, "Document not imported: Duplicate found " & duplicateobj("database") & "." & duplicateobj("document_number") & " from ZIP folder " & foldername & ": " & docname)
                                Else
                                    progresslvi.Text = "Document not imported: Duplicate found " & duplicateobj("database") & "." & duplicateobj("document_number") & " " & fullfilepath
                                    WriteLog(bolLog, "Document not imported: Duplicate found " & duplicateobj("database") & "." & duplicateobj("document_number") & " " & fullfilepath)
                                End If

                                progresslvi.ForeColor = Color.Gray
                                progresslvi.EnsureVisible()
                                success = False
                                ' Duplicates report "200", the same value as the other skip paths,
                                ' while success stays False.
                                returncode = "200"

                                'Delete duplicate file
                                If chkDeleteDuplicates.Checked = True Then
                                    Try
                                        ' The local file is deleted only when Delete Duplicates is
                                        ' checked, independent of the Move option.
                                        File.Delete(filepath)
                                        WriteLog(bolLog, "Source file deleted (document already imported) " + fullfilepath)
                                        progresslvi.Text = "Source file deleted (document already imported) " + fullfilepath
                                        progresslvi.ForeColor = Color.BlueViolet
                                        progresslvi.EnsureVisible()
                                    Catch ex As Exception
                                        WriteLog(bolLog, "ERROR: Unable to delete source file " + fullfilepath + " " + ex.Message)
                                        Node = WriteException("Unable to delete source file: " + fullfilepath)
                                        Call WriteException(ex.Message, Node)
                                    End Try
                                End If


                            End If '----------  duplicate ----------

                        Else
                            'file to be imported does not have correct file extension
                            totalskippedimportededdocs += 1
                            ' Counted as skipped rather than as failed. The tooltip and the nested
                            ' exception node both name the upper-case extension to configure.
                            progresslvi.Text = "File extension not configured for import " + fullfilepath
                            progresslvi.ForeColor = Color.Red
                            progresslvi.EnsureVisible()
                            progresslvi.ToolTipText = "To import these files, create a new File Type in the iManage Control Center with " + subdir.ToUpper + " set as the App Extension"
                            WriteLog(bolLog, "ERROR: File extension not configured for import " + fullfilepath)
                            Node = WriteException("File extension not configured for import " + fullfilepath)
                            WriteException("To import these files, create a new File Type in the iManage Control Center with " + subdir.ToUpper + " set as the App Extension", Node)
                            success = False
                            returncode = "200"

                        End If
                    Else
                        'zero byte file
                        totalskippedimportededdocs += 1
                        ' Zero-byte files are counted as skipped, with the same "200" return code
                        ' as the temp and extension skips.
                        progresslvi.Text = "Zero byte file will not be imported " + fullfilepath
                        progresslvi.ForeColor = Color.Red
                        progresslvi.EnsureVisible()
                        WriteLog(bolLog, "ERROR: Zero byte file will not be imported " + fullfilepath)
                        Node = WriteException("Zero byte file will not be imported " + fullfilepath)
                        returncode = "200"
                        success = False

                    End If '---- non zero length file ---- 
                Else
                    'temp file
                    totalskippedimportededdocs += 1
                    ' The "~" prefix test runs before the size check, so an empty temp file is
                    ' reported as a temp file.
                    progresslvi.Text = "temp file will not be imported " + fullfilepath
                    progresslvi.ForeColor = Color.Red
                    progresslvi.EnsureVisible()
                    WriteLog(bolLog, "ERROR: temp file will not be imported " + fullfilepath)
                    Node = WriteException("temp file will not be imported " + fullfilepath)
                    success = False
                    returncode = "200"

                End If
            Else
                'folder id is not found in the system
                WriteLog(bolLog, "ERROR: Unable to find folder " + folderid + "not found " + fullfilepath)
                WriteException("ERROR: Unable to find folder id " + folderid + " " + fullfilepath)
                progresslvi.Text = "Import aborted, cannot find folder " + folderid + " " + fullfilepath
                progresslvi.ForeColor = Color.Red
                progresslvi.EnsureVisible()
            End If

        Catch ex As Exception
            '-------------------------------------------------------------------------------------------------------
            ' Error handler to catch any exceptions 
            '-------------------------------------------------------------------------------------------------------
            Dim ErrorLine As String = GetErrorLine(ex)
            ' GetErrorLine supplies the line text for the log. The catch adds its own new row
            ' instead of reusing progresslvi, which may not have been assigned when the exception
            ' occurred.
            WriteLog(bolLog, "ERROR: in ImportFile: Line number " + ErrorLine + " : " + ex.Message)
            progresslvi = lvProgress.Items.Add("ERROR importing file " + fullfilepath)
            progresslvi.ForeColor = Color.Red
            progresslvi.EnsureVisible()
            WriteLog(bolLog, "ERROR importing file " + fullfilepath)
            ErrorNode = WriteException("File not imported " + fullfilepath)
            WriteException(ex.Message, ErrorNode)
            WriteException("Line Number: " & ErrorLine, ErrorNode)
            success = False
        End Try

        ' One last chance for the list and log views to repaint before the caller moves on to the
        ' next file.
        Application.DoEvents()

        ' True only from the two imported-document branches; every skip, abort, duplicate and
        ' error path returns False.
        Return success

    End Function

End Class
