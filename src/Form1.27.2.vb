' Uploads one local file as a document into a folder of a REST document service, and reports the
' outcome in the progress list, the log and the exception list. ImportFile first reads the target
' folder and its workspace. It then drops files whose names start with "~", empty files and files
' with unconfigured extensions, and can check for duplicates. Next it builds a document profile
' from the caller's values, the form's drop-downs and the folder or workspace profile, and streams
' a multipart POST. It shares form state with other code: customerendpoint, x_auth_token,
' bolAborted, bolProcessing, the running totals and many checkboxes. Option Compare Text makes
' every string = and Select Case comparison in this file ignore case.
Option Compare Text

Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web.Script.Serialization
Imports iwhost
Imports iwinterfaces
Imports iwTo
Imports Microsoft.WindowsAPICodePack
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports SharpCompress
Imports SharpCompress.Common
Imports SharpCompress.Archives
Imports SharpCompress.Archives.Rar
Imports MisaTor.ZipImporter
Imports Microsoft.VisualBasic.Logging

Partial Public Class Form1
    Inherits Form

    ''' <summary>
    ''' Imports one file and returns True only when the server answers with a "data" object that is
    ''' not flagged as an already-imported email. returncode is filled for the caller: the HTTP
    ''' status as text on a server reply, "0" or "-1" on some transport failures, and "200" for
    ''' files deliberately skipped or found to be duplicates. newdocobj receives the server's "data"
    ''' object. docnum and version are sent only for a supervised import with versionimporttype 1,
    ''' and newdocprofile supplies profile values that take priority over every default built here.
    ''' </summary>
    Private Function ImportFile(filepath As String, folderid As String, foldertype As String, foldername As String, ByRef returncode As String,
                                importtype As String, ByRef newdocobj As Object, versionimporttype As Integer, docnum As Integer,
                                version As Integer,
                                Optional newdocprofile As Dictionary(Of String, String) = Nothing, Optional docname As String = "") As Boolean
        'version import type:
        '1 = Import as a new version
        '2 = Import as a new document
        '3 = import as a new version with document number specified in CSV


        Dim jsonserialiser As JavaScriptSerializer
        Dim responsedata As Object
        Dim libraryid As String
        Dim folderprofileresponse As Object
        Dim doctype As String
        Dim myresponse As ListViewItem
        Dim myhttpwebresponse As HttpWebResponse

        ' The library id is the text before the first "!" in the folder id. For example, "LIB!42"
        ' gives "LIB". A folder id with no "!" is used whole as the library id, and both ids are
        ' put into every endpoint URL below.
        libraryid = folderid.Split("!")(0)
        Dim fiFileInfo As New FileInfo(filepath)
        Dim strdocuments As String
        strdocuments = ""
        Dim strdocclass As String = ""
        Dim strdoctype As String = ""
        Dim strdocauthor As String
        ' The operator is always the signed-in userid, while the author comes from the author
        ' drop-down. Both are only defaults: a newdocprofile that already holds "author" or
        ' "operator" keeps its own values.
        Dim strdocoperator As String = userid
        strdocauthor = cbAuthor.Text
        Dim bolDuplicate As Boolean = False
        Dim objextratdocattr As Object = Nothing
        Dim objfolderprofile As Object = Nothing
        Dim objsubclassresponse As Object = Nothing
        ' Despite its name, True here means that some required field could NOT be filled. Any
        ' branch that fails to find a subclass or a custom field sets it, and the check before the
        ' upload then aborts the import instead of posting an incomplete profile.
        Dim bolrequiredfieldsset As Boolean = False
        Dim rgKey As Microsoft.Win32.RegistryKey
        ' Stays False unless the registry key exists. So when the whole key is missing, no "size"
        ' is sent, but when the key exists and only the value is missing, the "Y" default turns
        ' size sending on.
        Dim bolfilesizereg As Boolean = False
        Dim myresponse2 As TreeNode
        Dim bolRegexRan As Boolean = False
        ' Matches a space followed by a parenthesised "digits v digits" tag. For example,
        ' "Contract (12v3)" is stripped to "Contract". "Contract(12v3)", with no space before the
        ' bracket, is left as it is.
        Dim system_date_pattern As String = "\s\(\d+v\d+\)"
        Dim matchResults As System.Text.RegularExpressions.MatchCollection
        Dim regresults As Object
        Dim bolemailmsg As Boolean = False
        Dim processstatus As String = ""
        Dim boldoctypefound As Boolean = False
        Dim bolfieldset As Boolean
        ' Every message shown to the user or written to the log uses this display form of the
        ' path. Opening, reading and deleting the file still use filepath exactly as it was passed
        ' in.
        Dim strdisplaypath As String = FromExtendedPath(filepath)

        Try
            'CSV file imports require object doc profiles be set too.
            If (importtype.ToUpper = "PST") Then
                If newdocprofile IsNot Nothing AndAlso newdocprofile.ContainsKey("name") Then
                    processstatus = "Importing: " & newdocprofile.Item("name")
                Else
                    processstatus = "Importing: Unknown email subject"
                End If
            Else
                If docname <> "" Then
                    processstatus = "Importing: " & docname
                Else
                    processstatus = "Importing: " & strdisplaypath
                End If
            End If
            ' This progress row is kept in myresponse and its text and colour are rewritten as the
            ' import moves on. That is why nearly every outcome below edits myresponse rather than
            ' adding a new row. Only the email and source-delete messages add further rows.
            myresponse = lvProgress.Items.Add(processstatus)
            ' Lets pending window messages run, so the new progress row is drawn before the
            ' blocking network calls start.
            Application.DoEvents()
            ' Assigning to the function name sets the default return value. Any path that does not
            ' later set True, including the missing-folder and unknown-folder-type paths, returns
            ' False.
            ImportFile = False
            'Get the folder profile
            'curl - X GET < URL > / libraries / < library_id >/ folders /< folder_id >
            strdocuments = customerendpoint + "/libraries/" + libraryid + "/folders/" + folderid
            ' Reads the folder. If bolAborted is set when the call returns, the import stops at
            ' once, clears bolProcessing and returns False, before any progress row text is
            ' changed.
            folderprofileresponse = RestCall(strdocuments, "GET", Not bolAborted, "", 1, False, "ImportFile")
            If bolAborted Then
                bolProcessing = False
                Return False
            Else
                If folderprofileresponse IsNot Nothing Then
                    If folderprofileresponse.containskey("data") Then
                        folderprofileresponse = folderprofileresponse("data")
                        ' The folder's workspace_id is used to read the workspace. Its "data" ends
                        ' up in objfolderprofile, so that variable holds workspace values, not
                        ' folder values, and serves as the second fallback for required custom
                        ' fields.
                        strdocuments = customerendpoint + "/libraries/" + libraryid + "/workspaces/" + folderprofileresponse("workspace_id")
                        objfolderprofile = RestCall(strdocuments, "GET", Not bolAborted, "", 1, False, "ImportFile")
                        If bolAborted Then
                            bolProcessing = False
                            Return False
                        Else
                            If objfolderprofile IsNot Nothing Then
                                If objfolderprofile.containskey("data") Then
                                    objfolderprofile = objfolderprofile("data")
                                Else
                                    ' A workspace reply without "data" leaves objfolderprofile as
                                    ' Nothing. Any required custom field that the folder profile
                                    ' cannot supply will then fail, and the import aborts.
                                    objfolderprofile = Nothing
                                End If

                            End If
                        End If
                    Else
                        ' A folder reply without "data" is treated the same as no reply. The
                        ' import skips straight to the "cannot find folder" message.
                        folderprofileresponse = Nothing
                        objfolderprofile = Nothing
                    End If

                End If

                ' The file is checked in a fixed order: names starting with "~" first, then zero
                ' length, then whether the extension is configured. Each rejection bumps
                ' totalskippedimportededdocs and sets returncode "200", so the caller can tell a
                ' deliberate skip from a failure.
                If (folderprofileresponse IsNot Nothing) Then
                    If Not fiFileInfo.Name.StartsWith("~") Then
                        If fiFileInfo.Length > 0 Then
                            ' The extension without its dot becomes the document type, so
                            ' "memo.docx" gives "docx". A file with no extension gives an empty
                            ' type, which then has to pass the same type lookup.
                            doctype = fiFileInfo.Extension
                            If doctype.StartsWith(".") Then
                                doctype = doctype.Substring(1)
                            End If

                            ' A blank docname falls back to the file name without its extension.
                            ' Callers that pass a name, such as zip or PST importers, keep theirs.
                            If docname = "" Then
                                docname = Path.GetFileNameWithoutExtension(filepath)
                            End If

                            'Check to see if the doc name contains the system date pattern  then strip it off.
                            matchResults = Regex.Matches(docname, system_date_pattern)
                            ' Each match is removed with Replace. So a name holding the same tag
                            ' twice loses every occurrence, and text elsewhere that exactly equals
                            ' a matched tag is removed too.
                            For Each regresults In matchResults
                                docname = docname.Replace(regresults.ToString, "")
                            Next

                            'trim the doc name to 254 chars
                            If docname.Length > 254 Then
                                ' Keeps at most the first 254 characters. A 300-character name is
                                ' cut to 254, and shorter names are untouched.
                                docname = docname.Substring(0, 254)
                            End If

                            ' With "import known only" unchecked, AddFileType's result decides
                            ' whether the file continues. GetDocType's return value is ignored
                            ' here, and strdoctype, which is passed to it, is what is later sent
                            ' as "type". With the box checked, only a True result from GetDocType
                            ' lets the file through.
                            If chkImportKnownOnly.Checked = False Then
                                boldoctypefound = AddFileType(doctype, libraryid)
                                GetDocType(doctype, strdoctype, libraryid)
                            Else
                                If GetDocType(doctype, strdoctype, libraryid) = True Then
                                    boldoctypefound = True
                                End If
                            End If
                            If boldoctypefound = True Then

                                ' Ignoring case, an .msg file uses the email class drop-down and
                                ' is marked as an email. That flag changes how the server reply is
                                ' read later: a reply carrying "activity_date" is counted as a
                                ' duplicate email.
                                If (doctype.ToUpper = "MSG") Then
                                    'If email msg then use the email doc class
                                    If strdocclass = "" Then
                                        strdocclass = cbEmailDocClass.Text
                                    End If

                                    bolemailmsg = True
                                Else
                                    If strdocclass = "" Then
                                        strdocclass = cbDocClass.Text
                                    End If
                                End If

                                ' The import type is matched without regard to case because of
                                ' Option Compare Text, so "ZIP" and "zip" both take the zip check.
                                ' Any type other than the four listed makes no check, and
                                ' bolDuplicate stays False.
                                If chkCheckForDuplicates.Checked = True Then
                                    Select Case importtype
                                        Case Is = "normal"
                                            ' Normal imports pass the same fixed default date for
                                            ' both create and edit, the value the CSV branch
                                            ' starts from before reading its columns.
                                            bolDuplicate = IsDuplicate(docname, folderid, filepath, objextratdocattr, New Date(599266080000000000), New Date(599266080000000000))
                                        Case Is = "zip"
                                            bolDuplicate = IsZipDuplicate(docname, folderid, filepath, objextratdocattr)
                                        Case Is = "pst"
                                            ' We don't check for duplicates for PST
                                            bolDuplicate = False
                                        Case Is = "csv"
                                            'For csv file docs with centera retention dates. the data will most likely be stored in the csv file.
                                            'so we need to retrieve it here.
                                            Dim objcsvcreatedate As Date = New Date(599266080000000000)
                                            Dim objcsveditdate As Date = New Date(599266080000000000)

                                            ' CSV profile dates are read in order, so
                                            ' file_create_date overrides create_date and
                                            ' file_edit_date overrides edit_date. For example, a
                                            ' row with both create_date A and file_create_date B
                                            ' checks duplicates with B. Values are converted from
                                            ' string to Date, and unparseable text throws, which
                                            ' lands in the outer Catch.
                                            If newdocprofile.ContainsKey("create_date") Then
                                                objcsvcreatedate = newdocprofile.Item("create_date")
                                            End If

                                            If newdocprofile.ContainsKey("edit_date") Then
                                                objcsveditdate = newdocprofile.Item("edit_date")
                                            End If

                                            If newdocprofile.ContainsKey("file_create_date") Then
                                                objcsvcreatedate = newdocprofile.Item("file_create_date")
                                            End If

                                            If newdocprofile.ContainsKey("file_edit_date") Then
                                                objcsveditdate = newdocprofile.Item("file_edit_date")
                                            End If

                                            ' A CSV row's own "name" is used for the duplicate
                                            ' check when present. This can differ from docname,
                                            ' which came from the file name.
                                            If newdocprofile.ContainsKey("name") Then
                                                bolDuplicate = IsDuplicate(newdocprofile.Item("name"), folderid, filepath, objextratdocattr, objcsvcreatedate, objcsveditdate)
                                            Else
                                                bolDuplicate = IsDuplicate(docname, folderid, filepath, objextratdocattr, objcsvcreatedate, objcsveditdate)
                                            End If
                                    End Select
                                End If

                                ' Only a non-duplicate builds a profile and uploads. A duplicate
                                ' goes to the gray "Duplicate found" branch near the end.
                                If bolDuplicate = False Then
                                    'Check the registry setting for sending the file size
                                    rgKey = My.Computer.Registry.CurrentUser.OpenSubKey(SOFTWARE_REG_ENTRY, False)
                                    If rgKey IsNot Nothing Then
                                        ' The value is compared case-insensitively to "N".
                                        ' Anything else, including the "Y" default when the value
                                        ' is absent, sends the file size in the profile.
                                        If rgKey.GetValue("UseFileSizeOnImport", "Y").toupper = "N" Then
                                            bolfilesizereg = False
                                        Else
                                            bolfilesizereg = True
                                        End If
                                    End If

                                    'This is only relevent to CSV imports.  I am assuming that the csv parser sets all the required profile values!
                                    'with the exception of the doc typ which it does derive from the filename extension.
                                    'Now in certain circumstancesa values for file_create_date can be eithe nothing for folder on/deaccess enabled
                                    'or 1/1/0001
                                    Dim file_created_date As Date = fiFileInfo.CreationTime
                                    Dim file_edit_date As Date = fiFileInfo.LastWriteTime

                                    'The file create date must not be later than the file edit date
                                    If file_created_date > file_edit_date Then
                                        file_created_date = file_edit_date
                                    End If

                                    ' Only the "folder" type builds and sends a document. Any
                                    ' other folder type matches the empty Case Else, so nothing is
                                    ' uploaded and the progress row keeps its "Importing:" text.
                                    Select Case foldertype
                                        Case Is = "folder"
                                            Dim doctype_user_class_subclass_fields As New Dictionary(Of String, Object)
                                            Dim docprofiledetails As New Dictionary(Of String, String)
                                            ' The caller's dictionary is used directly, not
                                            ' copied. Every key added here, including subclass,
                                            ' custom fields, dates and "extension", stays in the
                                            ' caller's newdocprofile after the call.
                                            If newdocprofile IsNot Nothing Then
                                                docprofiledetails = newdocprofile
                                                If docprofiledetails.ContainsKey("name") = False Then
                                                    docprofiledetails.Add("name", docname)
                                                End If
                                                If docprofiledetails.ContainsKey("type") = False Then
                                                    docprofiledetails.Add("type", strdoctype)
                                                End If

                                                If docprofiledetails.ContainsKey("class") = False Then
                                                    docprofiledetails.Add("class", strdocclass)
                                                End If
                                                If docprofiledetails.ContainsKey("author") = False Then
                                                    docprofiledetails.Add("author", strdocauthor)
                                                End If
                                                If docprofiledetails.ContainsKey("operator") = False Then
                                                    docprofiledetails.Add("operator", strdocoperator)
                                                End If
                                                If docprofiledetails.ContainsKey("file_create_date") = False Then
                                                    ' The "o" format writes the round-trip ISO 8601
                                                    ' form, with fractional seconds and time-zone
                                                    ' information, so the service can parse the exact
                                                    ' local timestamp.
                                                    docprofiledetails.Add("file_create_date", file_created_date.ToString("o"))
                                                End If
                                                If docprofiledetails.ContainsKey("file_edit_date") = False Then
                                                    docprofiledetails.Add("file_edit_date", file_edit_date.ToString("o"))
                                                End If

                                                If bolfilesizereg = True Then
                                                    If docprofiledetails.ContainsKey("size") = False Then
                                                        docprofiledetails.Add("size", fiFileInfo.Length.ToString)
                                                    End If
                                                End If

                                            Else
                                                ' Without a caller profile, the defaults are built
                                                ' fresh: name, author, operator, type from the type
                                                ' lookup, class from the drop-down, and both file
                                                ' dates. "size" is added only when the registry
                                                ' allows it, sent as the byte count in text.
                                                docprofiledetails.Add("name", docname)
                                                docprofiledetails.Add("author", strdocauthor)
                                                docprofiledetails.Add("operator", strdocoperator)
                                                docprofiledetails.Add("type", strdoctype)
                                                docprofiledetails.Add("class", strdocclass)
                                                docprofiledetails.Add("file_create_date", file_created_date.ToString("o"))
                                                docprofiledetails.Add("file_edit_date", file_edit_date.ToString("o"))
                                                If bolfilesizereg = True Then
                                                    docprofiledetails.Add("size", fiFileInfo.Length.ToString)
                                                End If
                                            End If

                                            'Check if all the required fields exist on folder
                                            If chkDebug.Checked Then WriteLog(True, "DEBUG: Checking Required Fields for " & docprofiledetails.Item("class"))


                                            ' Reads the class definition named by the profile's
                                            ' "class". This may be a class supplied by a CSV row
                                            ' rather than the drop-down, and it tells whether a
                                            ' subclass and which custom fields are required.
                                            strdocuments = customerendpoint + "/libraries/" + libraryid + "/classes/" + docprofiledetails.Item("class")
                                            objsubclassresponse = RestCall(strdocuments, "GET", Not bolAborted, "", 1, False, "ImportFile")
                                            If bolAborted Then
                                                bolProcessing = False
                                                Return False
                                            Else
                                                If objsubclassresponse IsNot Nothing Then
                                                    If objsubclassresponse.containskey("data") Then
                                                        objsubclassresponse = objsubclassresponse("data")
                                                        If objsubclassresponse.containskey("subclass_required") Then
                                                            ' When the class requires a subclass and the profile
                                                            ' has none, the folder profile's subclass is tried
                                                            ' first, then the subclass drop-down. If both are
                                                            ' empty, the required-field flag is set and the
                                                            ' upload is later refused.
                                                            If objsubclassresponse("subclass_required") = True Then
                                                                'Check that the sub class has been set in the doc profile array.
                                                                If docprofiledetails.ContainsKey("subclass") = False Then
                                                                    'if it doesn't then use the folder doc subclass.
                                                                    If folderprofileresponse("profile").containskey("subclass") Then
                                                                        docprofiledetails.Add("subclass", folderprofileresponse("profile")("subclass"))
                                                                    Else
                                                                        'If this is not set from the folder profile then set it from the doc sub class selection drop down.
                                                                        If cbDocSubClass.Text <> "" Then
                                                                            docprofiledetails.Add("subclass", cbDocSubClass.Text)
                                                                        Else
                                                                            WriteLog(bolLog, "ERROR: Unable to set required field subclass, aborting import")

                                                                            WriteException("ERROR: Unable to set required field subclass, aborting import", Nothing, Nothing)
                                                                            bolrequiredfieldsset = True
                                                                        End If
                                                                    End If
                                                                End If
                                                            End If
                                                        End If
                                                        ' required_fields is a list of field names. Each one
                                                        ' the profile lacks is filled from the folder's
                                                        ' "profile" object first, and from the workspace
                                                        ' data second. A field found in neither logs an
                                                        ' error and sets the abort flag, but the loop goes
                                                        ' on to report every missing field.
                                                        If objsubclassresponse.containskey("required_fields") Then
                                                            'If required fields exist then check if the fields are set from the folder profile
                                                            'If not set from the folder profile then take them from the workspace profile.
                                                            objsubclassresponse = objsubclassresponse("required_fields")
                                                            For Each fieldname In objsubclassresponse
                                                                bolfieldset = False
                                                                If chkDebug.Checked Then WriteLog(True, "DEBUG: Required Field " & fieldname)

                                                                ' Field names are lowercased before matching, so
                                                                ' "Custom1" is handled like "custom1". Only custom1
                                                                ' to custom12, custom29 and custom30 are looked up.
                                                                ' Any other required name matches no case and is
                                                                ' passed over without setting the abort flag.
                                                                Select Case fieldname.tolower
                                                                    ' Within this case, bolfieldset records whether the
                                                                    ' folder profile supplied the value, so the
                                                                    ' workspace fallback is tried only when it did not.
                                                                    ' Each of the other custom cases below repeats this
                                                                    ' same lookup order, changing only the key name.
                                                                    Case "custom1"
                                                                        If docprofiledetails.ContainsKey("custom1") = False Then
                                                                            'Get the custom1 field value from the folder profile
                                                                            If folderprofileresponse.containskey("profile") Then
                                                                                If folderprofileresponse("profile").containskey("custom1") Then
                                                                                    docprofiledetails.Add("custom1", folderprofileresponse("profile")("custom1"))
                                                                                    bolfieldset = True
                                                                                End If
                                                                            End If
                                                                            If bolfieldset = False Then
                                                                                'if the folder profile does not have custom1 set then try and set it from the workspace profile.
                                                                                If objfolderprofile IsNot Nothing Then
                                                                                    If objfolderprofile.containskey("custom1") Then
                                                                                        docprofiledetails.Add("custom1", objfolderprofile("custom1"))
                                                                                    Else
                                                                                        WriteLog(bolLog, "ERROR: Unable to set required field custom1, aborting import")

                                                                                        WriteException("ERROR: Unable to set required field custom1, aborting import", Nothing, Nothing)
                                                                                        bolrequiredfieldsset = True
                                                                                    End If
                                                                                Else
                                                                                    WriteLog(bolLog, "ERROR: Unable to set required field custom1, aborting import")

                                                                                    WriteException("ERROR: Unable to set required field custom1, aborting import", Nothing, Nothing)
                                                                                    bolrequiredfieldsset = True
                                                                                End If
                                                                            End If
                                                                        End If
                                                                    ' custom2 uses the same lookup order: a value
                                                                    ' already in the profile, then the folder profile,
                                                                    ' then the workspace data, otherwise log an error
                                                                    ' and set the abort flag.
                                                                    Case "custom2"
                                                                        If docprofiledetails.ContainsKey("custom2") = False Then
                                                                            'Get the custom2 field value from the folder profile
                                                                            If folderprofileresponse.containskey("profile") Then
                                                                                If folderprofileresponse("profile").containskey("custom2") Then
                                                                                    docprofiledetails.Add("custom2", folderprofileresponse("profile")("custom2"))
                                                                                    bolfieldset = True
                                                                                End If
                                                                            End If
                                                                            If bolfieldset = False Then
                                                                                'if the folder profile does not have custom2 set then try and set it from the workspace profile.
                                                                                If objfolderprofile IsNot Nothing Then
                                                                                    If objfolderprofile.containskey("custom2") Then
                                                                                        docprofiledetails.Add("custom2", objfolderprofile("custom2"))
                                                                                    Else
                                                                                        WriteLog(bolLog, "ERROR: Unable to set required field custom2, aborting import")

                                                                                        WriteException("ERROR: Unable to set required field custom2, aborting import", Nothing, Nothing)
                                                                                        bolrequiredfieldsset = True
                                                                                    End If
                                                                                Else
                                                                                    WriteLog(bolLog, "ERROR: Unable to set required field custom2, aborting import")

                                                                                    WriteException("ERROR: Unable to set required field custom2, aborting import", Nothing, Nothing)
                                                                                    bolrequiredfieldsset = True
                                                                                End If
                                                                            End If
                                                                        End If
                                                                    Case "custom3"
                                                                        If docprofiledetails.ContainsKey("custom3") = False Then
                                                                            'Get the custom3 field value from the folder profile
                                                                            If folderprofileresponse.containskey("profile") Then
                                                                                If folderprofileresponse("profile").containskey("custom3") Then
                                                                                    docprofiledetails.Add("custom3", folderprofileresponse("profile")("custom3"))
                                                                                    bolfieldset = True
                                                                                End If
                                                                            End If
                                                                            If bolfieldset = False Then
                                                                                'if the folder profile does not have custom3 set then try and set it from the workspace profile.
                                                                                If objfolderprofile IsNot Nothing Then
                                                                                    If objfolderprofile.containskey("custom3") Then
                                                                                        docprofiledetails.Add("custom3", objfolderprofile("custom3"))
                                                                                    Else
                                                                                        WriteLog(bolLog, "ERROR: Unable to set required field custom3, aborting import")

                                                                                        WriteException("ERROR: Unable to set required field custom3, aborting import", Nothing, Nothing)
                                                                                        bolrequiredfieldsset = True
                                                                                    End If
                                                                                Else
                                                                                    WriteLog(bolLog, "ERROR: Unable to set required field custom3, aborting import")

                                                                                    WriteException("ERROR: Unable to set required field custom3, aborting import", Nothing, Nothing)
                                                                                    bolrequiredfieldsset = True
                                                                                End If
                                                                            End If
                                                                        End If
                                                                    Case "custom4"
                                                                        If docprofiledetails.ContainsKey("custom4") = False Then
                                                                            'Get the custom4 field value from the folder profile
                                                                            If folderprofileresponse.containskey("profile") Then
                                                                                If folderprofileresponse("profile").containskey("custom4") Then
                                                                                    docprofiledetails.Add("custom4", folderprofileresponse("profile")("custom4"))
                                                                                    bolfieldset = True
                                                                                End If
                                                                            End If
                                                                            If bolfieldset = False Then
                                                                                'if the folder profile does not have custom4 set then try and set it from the workspace profile.
                                                                                If objfolderprofile IsNot Nothing Then
                                                                                    If objfolderprofile.containskey("custom4") Then
                                                                                        docprofiledetails.Add("custom4", objfolderprofile("custom4"))
                                                                                    Else
                                                                                        WriteLog(bolLog, "ERROR: Unable to set required field custom4, aborting import")

                                                                                        WriteException("ERROR: Unable to set required field custom4, aborting import", Nothing, Nothing)
                                                                                        bolrequiredfieldsset = True
                                                                                    End If
                                                                                Else
                                                                                    WriteLog(bolLog, "ERROR: Unable to set required field custom4, aborting import")

                                                                                    WriteException("ERROR: Unable to set required field custom4, aborting import", Nothing, Nothing)
                                                                                    bolrequiredfieldsset = True
                                                                                End If
                                                                            End If
                                                                        End If
                                                                    Case "custom5"
                                                                        If docprofiledetails.ContainsKey("custom5") = False Then
                                                                            'Get the custom5 field value from the folder profile
                                                                            If folderprofileresponse.containskey("profile") Then
                                                                                If folderprofileresponse("profile").containskey("custom5") Then
                                                                                    docprofiledetails.Add("custom5", folderprofileresponse("profile")("custom5"))
                                                                                    bolfieldset = True
                                                                                End If
                                                                            End If
                                                                            If bolfieldset = False Then
                                                                                'if the folder profile does not have custom5 set then try and set it from the workspace profile.
                                                                                If objfolderprofile IsNot Nothing Then
                                                                                    If objfolderprofile.containskey("custom5") Then
                                                                                        docprofiledetails.Add("custom5", objfolderprofile("custom5"))
                                                                                    Else
                                                                                        WriteLog(bolLog, "ERROR: Unable to set required field custom5, aborting import")

                                                                                        WriteException("ERROR: Unable to set required field custom5, aborting import", Nothing, Nothing)
                                                                                        bolrequiredfieldsset = True
                                                                                    End If
                                                                                Else
                                                                                    WriteLog(bolLog, "ERROR: Unable to set required field custom5, aborting import")

                                                                                    WriteException("ERROR: Unable to set required field custom5, aborting import", Nothing, Nothing)
                                                                                    bolrequiredfieldsset = True
                                                                                End If
                                                                            End If
                                                                        End If
                                                                    Case "custom6"
                                                                        If docprofiledetails.ContainsKey("custom6") = False Then
                                                                            'Get the custom6 field value from the folder profile
                                                                            If folderprofileresponse.containskey("profile") Then
                                                                                If folderprofileresponse("profile").containskey("custom6") Then
                                                                                    docprofiledetails.Add("custom6", folderprofileresponse("profile")("custom6"))
                                                                                    bolfieldset = True
                                                                                End If
                                                                            End If
                                                                            If bolfieldset = False Then
                                                                                'if the folder profile does not have custom6 set then try and set it from the workspace profile.
                                                                                If objfolderprofile IsNot Nothing Then
                                                                                    If objfolderprofile.containskey("custom6") Then
                                                                                        docprofiledetails.Add("custom6", objfolderprofile("custom6"))
                                                                                    Else
                                                                                        WriteLog(bolLog, "ERROR: Unable to set required field custom6, aborting import")

                                                                                        WriteException("ERROR: Unable to set required field custom6, aborting import", Nothing, Nothing)
                                                                                        bolrequiredfieldsset = True
                                                                                    End If
                                                                                Else
                                                                                    WriteLog(bolLog, "ERROR: Unable to set required field custom6, aborting import")

                                                                                    WriteException("ERROR: Unable to set required field custom6, aborting import", Nothing, Nothing)
                                                                                    bolrequiredfieldsset = True
                                                                                End If
                                                                            End If
                                                                        End If
                                                                    Case "custom7"
                                                                        If docprofiledetails.ContainsKey("custom7") = False Then
                                                                            'Get the custom7 field value from the folder profile
                                                                            If folderprofileresponse.containskey("profile") Then
                                                                                If folderprofileresponse("profile").containskey("custom7") Then
                                                                                    docprofiledetails.Add("custom7", folderprofileresponse("profile")("custom7"))
                                                                                    bolfieldset = True
                                                                                End If
                                                                            End If
                                                                            If bolfieldset = False Then
                                                                                'if the folder profile does not have custom7 set then try and set it from the workspace profile.
                                                                                If objfolderprofile IsNot Nothing Then
                                                                                    If objfolderprofile.containskey("custom7") Then
                                                                                        docprofiledetails.Add("custom7", objfolderprofile("custom7"))
                                                                                    Else
                                                                                        WriteLog(bolLog, "ERROR: Unable to set required field custom7, aborting import")

                                                                                        WriteException("ERROR: Unable to set required field custom7, aborting import", Nothing, Nothing)
                                                                                        bolrequiredfieldsset = True
                                                                                    End If
                                                                                Else
                                                                                    WriteLog(bolLog, "ERROR: Unable to set required field custom7, aborting import")

                                                                                    WriteException("ERROR: Unable to set required field custom7, aborting import", Nothing, Nothing)
                                                                                    bolrequiredfieldsset = True
                                                                                End If
                                                                            End If
                                                                        End If
                                                                    Case "custom8"
                                                                        If docprofiledetails.ContainsKey("custom8") = False Then
                                                                            'Get the custom8 field value from the folder profile
                                                                            If folderprofileresponse.containskey("profile") Then
                                                                                If folderprofileresponse("profile").containskey("custom8") Then
                                                                                    docprofiledetails.Add("custom8", folderprofileresponse("profile")("custom8"))
                                                                                    bolfieldset = True
                                                                                End If
                                                                            End If
                                                                            If bolfieldset = False Then
                                                                                'if the folder profile does not have custom8 set then try and set it from the workspace profile.
                                                                                If objfolderprofile IsNot Nothing Then
                                                                                    If objfolderprofile.containskey("custom8") Then
                                                                                        docprofiledetails.Add("custom8", objfolderprofile("custom8"))
                                                                                    Else
                                                                                        WriteLog(bolLog, "ERROR: Unable to set required field custom8, aborting import")

                                                                                        WriteException("ERROR: Unable to set required field custom8, aborting import", Nothing, Nothing)
                                                                                        bolrequiredfieldsset = True
                                                                                    End If
                                                                                Else
                                                                                    WriteLog(bolLog, "ERROR: Unable to set required field custom8, aborting import")

                                                                                    WriteException("ERROR: Unable to set required field custom8, aborting import", Nothing, Nothing)
                                                                                    bolrequiredfieldsset = True
                                                                                End If
                                                                            End If
                                                                        End If
                                                                    Case "custom9"
                                                                        If docprofiledetails.ContainsKey("custom9") = False Then
                                                                            'Get the custom9 field value from the folder profile
                                                                            If folderprofileresponse.containskey("profile") Then
                                                                                If folderprofileresponse("profile").containskey("custom9") Then
                                                                                    docprofiledetails.Add("custom9", folderprofileresponse("profile")("custom9"))
                                                                                    bolfieldset = True
                                                                                End If
                                                                            End If
                                                                            If bolfieldset = False Then
                                                                                'if the folder profile does not have custom9 set then try and set it from the workspace profile.
                                                                                If objfolderprofile IsNot Nothing Then
                                                                                    If objfolderprofile.containskey("custom9") Then
                                                                                        docprofiledetails.Add("custom9", objfolderprofile("custom9"))
                                                                                    Else
                                                                                        WriteLog(bolLog, "ERROR: Unable to set required field custom9, aborting import")

                                                                                        WriteException("ERROR: Unable to set required field custom9, aborting import", Nothing, Nothing)
                                                                                        bolrequiredfieldsset = True
                                                                                    End If
                                                                                Else
                                                                                    WriteLog(bolLog, "ERROR: Unable to set required field custom9, aborting import")

                                                                                    WriteException("ERROR: Unable to set required field custom9, aborting import", Nothing, Nothing)
                                                                                    bolrequiredfieldsset = True
                                                                                End If
                                                                            End If
                                                                        End If
                                                                    Case "custom10"
                                                                        If docprofiledetails.ContainsKey("custom10") = False Then
                                                                            'Get the custom10 field value from the folder profile
                                                                            If folderprofileresponse.containskey("profile") Then
                                                                                If folderprofileresponse("profile").containskey("custom10") Then
                                                                                    docprofiledetails.Add("custom10", folderprofileresponse("profile")("custom10"))
                                                                                    bolfieldset = True
                                                                                End If
                                                                            End If
                                                                            If bolfieldset = False Then
                                                                                'if the folder profile does not have custom10 set then try and set it from the workspace profile.
                                                                                If objfolderprofile IsNot Nothing Then
                                                                                    If objfolderprofile.containskey("custom10") Then
                                                                                        docprofiledetails.Add("custom10", objfolderprofile("custom10"))
                                                                                    Else
                                                                                        WriteLog(bolLog, "ERROR: Unable to set required field custom10, aborting import")

                                                                                        WriteException("ERROR: Unable to set required field custom10, aborting import", Nothing, Nothing)
                                                                                        bolrequiredfieldsset = True
                                                                                    End If
                                                                                Else
                                                                                    WriteLog(bolLog, "ERROR: Unable to set required field custom10, aborting import")

                                                                                    WriteException("ERROR: Unable to set required field custom10, aborting import", Nothing, Nothing)
                                                                                    bolrequiredfieldsset = True
                                                                                End If
                                                                            End If
                                                                        End If
                                                                    Case "custom11"
                                                                        If docprofiledetails.ContainsKey("custom11") = False Then
                                                                            'Get the custom11 field value from the folder profile
                                                                            If folderprofileresponse.containskey("profile") Then
                                                                                If folderprofileresponse("profile").containskey("custom11") Then
                                                                                    docprofiledetails.Add("custom11", folderprofileresponse("profile")("custom11"))
                                                                                    bolfieldset = True
                                                                                End If
                                                                            End If
                                                                            If bolfieldset = False Then
                                                                                'if the folder profile does not have custom11 set then try and set it from the workspace profile.
                                                                                If objfolderprofile IsNot Nothing Then
                                                                                    If objfolderprofile.containskey("custom11") Then
                                                                                        docprofiledetails.Add("custom11", objfolderprofile("custom11"))
                                                                                    Else
                                                                                        WriteLog(bolLog, "ERROR: Unable to set required field custom11, aborting import")

                                                                                        WriteException("ERROR: Unable to set required field custom11, aborting import", Nothing, Nothing)
                                                                                        bolrequiredfieldsset = True
                                                                                    End If
                                                                                Else
                                                                                    WriteLog(bolLog, "ERROR: Unable to set required field custom11, aborting import")

                                                                                    WriteException("ERROR: Unable to set required field custom11, aborting import", Nothing, Nothing)
                                                                                    bolrequiredfieldsset = True
                                                                                End If
                                                                            End If
                                                                        End If
                                                                    Case "custom12"
                                                                        If docprofiledetails.ContainsKey("custom12") = False Then
                                                                            'Get the custom12 field value from the folder profile
                                                                            If folderprofileresponse.containskey("profile") Then
                                                                                If folderprofileresponse("profile").containskey("custom12") Then
                                                                                    docprofiledetails.Add("custom12", folderprofileresponse("profile")("custom12"))
                                                                                    bolfieldset = True
                                                                                End If
                                                                            End If
                                                                            If bolfieldset = False Then
                                                                                'if the folder profile does not have custom12 set then try and set it from the workspace profile.
                                                                                If objfolderprofile IsNot Nothing Then
                                                                                    If objfolderprofile.containskey("custom12") Then
                                                                                        docprofiledetails.Add("custom12", objfolderprofile("custom12"))
                                                                                    Else
                                                                                        WriteLog(bolLog, "ERROR: Unable to set required field custom12, aborting import")

                                                                                        WriteException("ERROR: Unable to set required field custom12, aborting import", Nothing, Nothing)
                                                                                        bolrequiredfieldsset = True
                                                                                    End If
                                                                                Else
                                                                                    WriteLog(bolLog, "ERROR: Unable to set required field custom12, aborting import")

                                                                                    WriteException("ERROR: Unable to set required field custom12, aborting import", Nothing, Nothing)
                                                                                    bolrequiredfieldsset = True
                                                                                End If
                                                                            End If
                                                                        End If
                                                                    ' After custom12 the handled names jump to custom29
                                                                    ' and custom30. Required fields custom13 to custom28
                                                                    ' are not looked up here and do not stop the upload.
                                                                    Case "custom29"
                                                                        If docprofiledetails.ContainsKey("custom29") = False Then
                                                                            'Get the custom29 field value from the folder profile
                                                                            If folderprofileresponse.containskey("profile") Then
                                                                                If folderprofileresponse("profile").containskey("custom29") Then
                                                                                    docprofiledetails.Add("custom29", folderprofileresponse("profile")("custom29"))
                                                                                    bolfieldset = True
                                                                                End If
                                                                            End If
                                                                            If bolfieldset = False Then
                                                                                'if the folder profile does not have custom29 set then try and set it from the workspace profile.
                                                                                If objfolderprofile IsNot Nothing Then
                                                                                    If objfolderprofile.containskey("custom29") Then
                                                                                        docprofiledetails.Add("custom29", objfolderprofile("custom29"))
                                                                                    Else
                                                                                        WriteLog(bolLog, "ERROR: Unable to set required field custom29, aborting import")

                                                                                        WriteException("ERROR: Unable to set required field custom29, aborting import", Nothing, Nothing)
                                                                                        bolrequiredfieldsset = True
                                                                                    End If
                                                                                Else
                                                                                    WriteLog(bolLog, "ERROR: Unable to set required field custom29, aborting import")

                                                                                    WriteException("ERROR: Unable to set required field custom29, aborting import", Nothing, Nothing)
                                                                                    bolrequiredfieldsset = True
                                                                                End If
                                                                            End If
                                                                        End If
                                                                    Case "custom30"
                                                                        If docprofiledetails.ContainsKey("custom30") = False Then
                                                                            'Get the custom30 field value from the folder profile
                                                                            If folderprofileresponse.containskey("profile") Then
                                                                                If folderprofileresponse("profile").containskey("custom30") Then
                                                                                    docprofiledetails.Add("custom30", folderprofileresponse("profile")("custom30"))
                                                                                    bolfieldset = True
                                                                                End If
                                                                            End If
                                                                            If bolfieldset = False Then
                                                                                'if the folder profile does not have custom30 set then try and set it from the workspace profile.
                                                                                If objfolderprofile IsNot Nothing Then
                                                                                    If objfolderprofile.containskey("custom30") Then
                                                                                        docprofiledetails.Add("custom30", objfolderprofile("custom30"))
                                                                                    Else
                                                                                        WriteLog(bolLog, "ERROR: Unable to set required field custom30, aborting import")

                                                                                        WriteException("ERROR: Unable to set required field custom30, aborting import", Nothing, Nothing)
                                                                                        bolrequiredfieldsset = True
                                                                                    End If
                                                                                Else
                                                                                    WriteLog(bolLog, "ERROR: Unable to set required field custom30, aborting import")

                                                                                    WriteException("ERROR: Unable to set required field custom30, aborting import", Nothing, Nothing)
                                                                                    bolrequiredfieldsset = True
                                                                                End If
                                                                            End If

                                                                        End If

                                                                End Select
                                                            Next
                                                        End If
                                                    End If

                                                End If
                                            End If
                                            ' This top-level flag is added beside the profile in
                                            ' the request JSON. It is added only if missing,
                                            ' although the dictionary is always new at this point.
                                            If doctype_user_class_subclass_fields.ContainsKey("warnings_for_required_and_disabled_fields") = False Then
                                                doctype_user_class_subclass_fields.Add("warnings_for_required_and_disabled_fields", True)
                                            End If
                                            ' The upload happens only when every required field
                                            ' was resolved. Otherwise the progress row turns red
                                            ' with the "required fields not found" message and the
                                            ' function returns False.
                                            If bolrequiredfieldsset = False Then
                                                ' A supervised import posts to the "/supervised"
                                                ' endpoint. It adds create_date and edit_date from
                                                ' the file if they are missing, and chooses whether
                                                ' the server assigns a new document number or uses
                                                ' the supplied one.
                                                If chkSupervisedImport.Checked = True Then
                                                    'url = https://**app url**/work/api/v2/libraries/<libraryid>/folders/<folderid>/documents/supervised
                                                    strdocuments = customerendpoint + "/libraries/" + libraryid + "/folders/" + folderid + "/documents/supervised"

                                                    If docprofiledetails.ContainsKey("create_date") = False Then
                                                        docprofiledetails.Add("create_date", fiFileInfo.CreationTime.ToString("o"))
                                                    End If

                                                    If docprofiledetails.ContainsKey("edit_date") = False Then
                                                        docprofiledetails.Add("edit_date", fiFileInfo.LastWriteTime.ToString("o"))
                                                    End If

                                                    ' Only versionimporttype 1 sends "specify_doc_num"
                                                    ' with docnum and version. Both 2 and 3 take the
                                                    ' Else branch and send "new_doc_num", so a
                                                    ' CSV-specified number has to arrive through the
                                                    ' profile's own "document_number" key.
                                                    If versionimporttype = 1 Then
                                                        If doctype_user_class_subclass_fields.ContainsKey("supervised_import_type") = False Then
                                                            doctype_user_class_subclass_fields.Add("supervised_import_type", "specify_doc_num")
                                                        End If
                                                        If docprofiledetails.ContainsKey("document_number") = False Then
                                                            docprofiledetails.Add("document_number", docnum)
                                                        End If
                                                        If docprofiledetails.ContainsKey("version") = False Then
                                                            docprofiledetails.Add("version", version)
                                                        End If
                                                        If docprofiledetails.ContainsKey("extension") = False Then
                                                            docprofiledetails.Add("extension", doctype)
                                                        End If
                                                    Else
                                                        If doctype_user_class_subclass_fields.ContainsKey("supervised_import_type") = False Then
                                                            doctype_user_class_subclass_fields.Add("supervised_import_type", "new_doc_num")
                                                        End If
                                                        If docprofiledetails.ContainsKey("extension") = False Then
                                                            docprofiledetails.Add("extension", doctype)
                                                        End If
                                                    End If
                                                Else
                                                    'url = https://**app url**/work/api/v2/libraries/<libraryid>/folders/<folderid>/documents
                                                    strdocuments = customerendpoint + "/libraries/" + libraryid + "/folders/" + folderid + "/documents"
                                                End If
                                                ' The request body nests the profile under
                                                ' "doc_profile" next to the top-level flags. For
                                                ' example:
                                                ' {"warnings_for_required_and_disabled_fields":true,"supervised_import_type":"new_doc_num","doc_profile":{"name":...}}.
                                                doctype_user_class_subclass_fields.Add("doc_profile", docprofiledetails)

                                                Try
                                                    ' Debug output lists the endpoint, the file, every
                                                    ' top-level flag and every profile key with its
                                                    ' value. The empty Catch means a failure while
                                                    ' formatting these lines, such as a Nothing value,
                                                    ' never stops the upload.
                                                    If chkDebug.Checked Then
                                                        WriteLog(True, "DEBUG: File Import Endpoint = " & strdocuments)
                                                        WriteLog(True, "DEBUG: Importing file " & filepath)
                                                        For i As Integer = 0 To doctype_user_class_subclass_fields.Keys.Count - 1 Step 1
                                                            If doctype_user_class_subclass_fields.Keys(i) <> "doc_profile" Then
                                                                WriteLog(True, "DEBUG: " & doctype_user_class_subclass_fields.Keys(i).ToString & "|" & doctype_user_class_subclass_fields.Values(i).ToString)
                                                            End If

                                                        Next

                                                        For i As Integer = 0 To docprofiledetails.Keys.Count - 1 Step 1
                                                            WriteLog(True, "DEBUG: (doc_profile) " & docprofiledetails.Keys(i).ToString & "|" & docprofiledetails.Values(i).ToString)
                                                        Next
                                                    End If
                                                Catch ex As Exception
                                                End Try

                                                ' The multipart boundary is the current tick count
                                                ' in hex behind ten dashes, so it changes between
                                                ' uploads. newLine starts a part and postBoundary,
                                                ' with its trailing "--", ends the body.
                                                Dim mimeBoundary As String = String.Format("----------{0}", DateTime.Now.Ticks.ToString("x"))
                                                Dim newLine As String = String.Format(vbCrLf & "--{0}" & vbCrLf, mimeBoundary)
                                                Dim postBoundary As String = String.Format(vbCrLf & "--{0}--" & vbCrLf, mimeBoundary)

                                                ' The token is refreshed just before the request is
                                                ' built, so the X-Auth-Token header below carries
                                                ' the value current at upload time.
                                                RefreshToken()
                                                'Start uploading data with HttpWebrequest
                                                Dim uploadUrl As String = strdocuments
                                                Dim httpRequest As HttpWebRequest = DirectCast(WebRequest.CreateHttp(uploadUrl), HttpWebRequest)
                                                ' The timeout box is read as seconds and converted
                                                ' to milliseconds. Text that is not a number throws,
                                                ' which lands in the outer Catch. The streaming path
                                                ' below replaces this with an infinite wait.
                                                httpRequest.Timeout = CDbl(txtTimeout.Text) * 1000
                                                httpRequest.Method = "POST"
                                                httpRequest.Accept = "application/json"
                                                httpRequest.KeepAlive = True
                                                httpRequest.Headers("X-Auth-Token") = x_auth_token
                                                httpRequest.ContentType = String.Format("multipart/form-data; boundary={0}", mimeBoundary)

                                                'The request stream data
                                                Dim postData As New StringBuilder()
                                                ' The first part is the JSON profile, the second is
                                                ' the file bytes. Everything up to the file's blank
                                                ' header line is collected in postData so it can be
                                                ' measured in bytes before anything is sent.
                                                postData.Append(newLine)
                                                'profile section
                                                postData.Append("Content-Disposition: form-data;name=""profile"";Content-Type=""application/json""" + vbCrLf)
                                                postData.Append("charset=utf-8" + vbCrLf)
                                                postData.Append("Content-Transfer-Encoding: 8bit" + vbCrLf)
                                                postData.Append(vbCrLf)
                                                ' Json.NET serialises the dictionary, including the
                                                ' nested doc_profile dictionary and any number
                                                ' values such as document_number, into a single JSON
                                                ' object.
                                                postData.Append(JsonConvert.SerializeObject(doctype_user_class_subclass_fields))
                                                postData.Append(newLine)

                                                ' The part's file name is only the leaf name of
                                                ' filepath. The server sees the local file name, not
                                                ' the display name or the cleaned docname.
                                                postData.Append(String.Format("Content-Disposition: form-data;name =""myFile"";filename=""{0}""" + vbCrLf, Path.GetFileName(filepath)))
                                                postData.Append("Content-Type: application/octet-stream;charset=ISO-8859-1" + vbCrLf)
                                                postData.Append(vbCrLf)
                                                Dim streamwrite As Boolean = True

                                                If streamwrite Then
                                                    ' The file is sent in reads of 1,310,720 bytes,
                                                    ' which is 1.25 MiB, so large files are never held
                                                    ' in memory all at once.
                                                    Dim bufferLength As Integer = 1310720

                                                    Dim utf8enc As UTF8Encoding = New UTF8Encoding()
                                                    ' With write buffering off, HttpWebRequest sends
                                                    ' bytes as they are written and needs an exact
                                                    ' ContentLength in advance. Any mismatch between the
                                                    ' declared and written byte counts makes the request
                                                    ' fail.
                                                    httpRequest.ContinueTimeout = -1
                                                    httpRequest.AllowWriteStreamBuffering = False
                                                    httpRequest.AllowReadStreamBuffering = False

                                                    'Indicates that a request to a  System.Net.HttpWebRequest will wait an infinite amount of time for a System.Net.HttpWebResponse.
                                                    httpRequest.Timeout = -1
                                                    Dim uploadFileStream As FileStream = File.OpenRead(filepath)
                                                    Dim streamlength As Long = postData.Length + uploadFileStream.Length + postBoundary.Length
                                                    ' The length counts the preamble in UTF-8 bytes, not
                                                    ' characters, because non-ASCII file names take more
                                                    ' than one byte each. For example, "Café.txt" adds
                                                    ' one byte more than its character count. The
                                                    ' boundary text is plain ASCII, so its character
                                                    ' count equals its byte count.
                                                    streamlength = utf8enc.GetBytes(postData.ToString).Length + uploadFileStream.Length + postBoundary.Length
                                                    httpRequest.ContentLength = streamlength
                                                    Try
                                                        ' GetRequestStream opens the connection. The
                                                        ' preamble is written first, then the file chunks,
                                                        ' then the closing boundary, which is the same order
                                                        ' used for the length sum above.
                                                        Using outputStream As Stream = httpRequest.GetRequestStream()
                                                            'Indicates that a write operation on a stream will wait an infinite amount of time before timing out.
                                                            outputStream.WriteTimeout = -1
                                                            'Indicates that a read operation on a stream will wait an infinite amount of time before timing out.
                                                            outputStream.ReadTimeout = -1

                                                            'Convert the postdata to byte[] format and write into the outputstream
                                                            Dim buffer As Byte() = utf8enc.GetBytes(postData.ToString())
                                                            outputStream.Write(buffer, 0, buffer.Length)

                                                            Dim reader As New BinaryReader(uploadFileStream)
                                                            'Write the file in chunks
                                                            Do While uploadFileStream.Position < uploadFileStream.Length
                                                                buffer = reader.ReadBytes(bufferLength)
                                                                outputStream.Write(buffer, 0, buffer.Length)

                                                                'Update the progress
                                                                If myresponse.Text <> (CInt((uploadFileStream.Position / uploadFileStream.Length) * 100)).ToString & "% " & processstatus Then
                                                                    myresponse.Text = (CInt((uploadFileStream.Position / uploadFileStream.Length) * 100)).ToString & "% " & processstatus
                                                                End If
                                                                Application.DoEvents()

                                                            Loop
                                                            ' The closing boundary is written last. Without it
                                                            ' the multipart body is incomplete and the byte
                                                            ' count no longer matches ContentLength.
                                                            buffer = utf8enc.GetBytes(postBoundary)
                                                            outputStream.Write(buffer, 0, buffer.Length)
                                                            uploadFileStream.Close()
                                                            reader.Close()
                                                        End Using
                                                    Catch ex As Exception
                                                        Debug.Print(ex.Message)
                                                        ' The error is printed and rethrown, so a write
                                                        ' failure skips the response handling and reaches
                                                        ' the outer Catch, which marks the file as not
                                                        ' imported. The Finally block still closes the file.
                                                        Throw
                                                    Finally
                                                        uploadFileStream.Close()
                                                    End Try
                                                Else

                                                    Dim strm As New MemoryStream
                                                    Dim bbody() As Byte
                                                    bbody = System.Text.Encoding.Unicode.GetBytes(postData.ToString)
                                                    strm.Write(bbody, 0, bbody.Length)
                                                    Dim bin As New BinaryReader(File.OpenRead(filepath))
                                                    bbody = bin.ReadBytes(bin.BaseStream.Length)
                                                    strm.Write(bbody, 0, bbody.Length)
                                                    bbody = System.Text.Encoding.Unicode.GetBytes(postBoundary)
                                                    strm.Write(bbody, 0, bbody.Length)
                                                    strm.Flush()

                                                    httpRequest.ContentLength = strm.Length
                                                    Dim destination As IO.Stream = httpRequest.GetRequestStream
                                                    strm.WriteTo(destination)

                                                    bin.Close()
                                                End If

                                                Try

                                                    'Try to get the web response
                                                    ServicePointManager.Expect100Continue = True
                                                    ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
                                                    ' Starts as "0" so a transport failure with no HTTP
                                                    ' reply and an unrecognised message leaves "0"
                                                    ' rather than an earlier value.
                                                    returncode = "0"
                                                    If chkDebug.Checked Then WriteLog(True, "DEBUG: Endpoint=" & strdocuments)
                                                    ' GetResponse finishes the upload and waits for the
                                                    ' status. Any non-success status raises a
                                                    ' WebException, so reaching the next line means the
                                                    ' server accepted the request.
                                                    myhttpwebresponse = httpRequest.GetResponse()    'Tells upload server we are finished. expects HTTP status reply.
                                                Catch wex As WebException
                                                    Dim httpResponse As HttpWebResponse = wex.Response

                                                    WriteLog(bolLog, "ERROR: Unable to import file " & strdisplaypath)

                                                    WriteException("ERROR: Unable to import file " & strdisplaypath, Nothing, Nothing)
                                                    WriteLog(bolLog, "ERROR: " & wex.Message)

                                                    WriteException("ERROR: " & wex.Message, Nothing, Nothing)
                                                    If httpResponse IsNot Nothing Then
                                                        ' An HttpStatusCode assigned to a String becomes its
                                                        ' number as text, so a rate-limit reply stores
                                                        ' "429". That is the value compared further down to
                                                        ' choose the timeout message.
                                                        returncode = httpResponse.StatusCode
                                                    End If
                                                    ' A dropped connection with this exact message sets
                                                    ' returncode "-1". Under Option Compare Text the
                                                    ' match ignores case, but any other wording keeps
                                                    ' the status or "0".
                                                    If wex.Message = "The underlying connection was closed: An unexpected error occurred on a receive." Then
                                                        returncode = "-1"
                                                    End If

                                                    TrafficOptimisation(wex.Response)
                                                    Dim responsestring As String
                                                    Dim myerrorhttpwebresponse As HttpWebResponse = wex.Response
                                                    If myerrorhttpwebresponse IsNot Nothing Then
                                                        ' The server's error body is read and logged when
                                                        ' there is one, so the log shows the service's own
                                                        ' reason for refusing the file.
                                                        Using sr As New StreamReader(myerrorhttpwebresponse.GetResponseStream())
                                                            responsestring = sr.ReadToEnd()
                                                        End Using
                                                        WriteLog(bolLog, "ERROR: " & responsestring)

                                                        WriteException("ERROR: " & responsestring, Nothing, Nothing)
                                                    End If
                                                End Try

                                                ' Only a successful reply is parsed.
                                                ' JavaScriptSerializer turns a JSON object into a
                                                ' Dictionary(Of String, Object), which is what the
                                                ' late-bound containskey and indexing below rely on.
                                                If IsNothing(myhttpwebresponse) = False Then
                                                    returncode = myhttpwebresponse.StatusCode
                                                    TrafficOptimisation(myhttpwebresponse)
                                                    Dim responsereader As StreamReader = New StreamReader(myhttpwebresponse.GetResponseStream, Encoding.UTF8)
                                                    Dim tmpresponse As String = responsereader.ReadToEnd()
                                                    responsereader.Close()
                                                    myhttpwebresponse.Close()
                                                    jsonserialiser = New JavaScriptSerializer()
                                                    responsedata = jsonserialiser.Deserialize(Of Object)(tmpresponse)
                                                    ' Each successful call pushes token_expiry forward
                                                    ' by token_expires_seconds from now, keeping the
                                                    ' shared expiry time in step with server activity.
                                                    token_expiry = DateAdd(DateInterval.Second, token_expires_seconds, Now)
                                                End If

                                                ' responsedata stays Nothing whenever GetResponse
                                                ' threw. That sends control to the 429 or
                                                ' unknown-error branch, and no totals are changed.
                                                If responsedata IsNot Nothing Then
                                                    If responsedata.containskey("data") Then
                                                        responsedata = responsedata("data")
                                                        newdocobj = responsedata
                                                        'check if the doc is a duplicate e-mail an email aleady imported from a PST file
                                                        If bolemailmsg Then
                                                            ' For an email, a reply carrying "activity_date" is
                                                            ' counted as an already-imported email. It gets a
                                                            ' gray row, ImportFile stays False and returncode
                                                            ' becomes "200", so it is reported like a duplicate
                                                            ' rather than a failure.
                                                            If responsedata.containskey("activity_date") Then
                                                                totalduplicatedocs += 1
                                                                myresponse = lvProgress.Items.Add("Duplicate email " & responsedata("id"))
                                                                ' Zip imports log the zip folder name and docname,
                                                                ' because filepath points at an extracted copy.
                                                                ' Other imports log the path itself.
                                                                If importtype.ToUpper = "ZIP" Then

                                                                    WriteLog(bolLog, "Duplicate Email " & responsedata("database") & "." & responsedata("document_number") & " from ZIP folder " & foldername & ": " & docname)

                                                                Else
                                                                    WriteLog(bolLog, "Duplicate Email " & responsedata("database") & "." & responsedata("document_number") & " " & filepath)
                                                                End If
                                                                myresponse.ForeColor = Color.Gray
                                                                ImportFile = False
                                                                returncode = "200"
                                                            Else
                                                                myresponse = lvProgress.Items.Add("Email imported " & responsedata("id"))
                                                                If importtype.ToUpper = "ZIP" Then

                                                                    WriteLog(bolLog, "Email imported " & responsedata("database") & "." & responsedata("document_number") & " from ZIP folder " & foldername & ": " & docname)

                                                                Else
                                                                    WriteLog(bolLog, "Email imported " & responsedata("database") & "." & responsedata("document_number") & " " & strdisplaypath)

                                                                End If
                                                                myresponse.ForeColor = Color.Black
                                                                ImportFile = True
                                                                totalimporteddocs += 1
                                                            End If

                                                        Else
                                                            myresponse = lvProgress.Items.Add("Document imported " & responsedata("id"))
                                                            If importtype.ToUpper = "ZIP" Then

                                                                WriteLog(bolLog, "Document imported " & responsedata("database") & "." & responsedata("document_number") & " from ZIP folder " & foldername & ": " & docname)

                                                            Else
                                                                WriteLog(bolLog, "Document imported " & responsedata("database") & "." & responsedata("document_number") & " " & strdisplaypath)
                                                            End If
                                                            myresponse.ForeColor = Color.Black
                                                            ImportFile = True
                                                            totalimporteddocs += 1
                                                        End If


                                                        myresponse.EnsureVisible()

                                                        ' In move mode the source is deleted only after a
                                                        ' successful import or a duplicate-email reply. A
                                                        ' failed delete is logged, but the import result
                                                        ' stays as already set.
                                                        If rbMove.Checked Then
                                                            Try
                                                                File.Delete(filepath)

                                                                WriteLog(bolLog, "Source file deleted " & strdisplaypath)
                                                                myresponse = lvProgress.Items.Add("Source file deleted " & strdisplaypath)
                                                                myresponse.ForeColor = Color.BlueViolet
                                                                myresponse.EnsureVisible()
                                                            Catch ex As Exception

                                                                WriteLog(bolLog, "ERROR: Unable to delete source file " & strdisplaypath & " " & ex.Message)
                                                                myresponse2 = WriteException("Unable to delete source file " & strdisplaypath, Nothing, Nothing)
                                                                WriteException(ex.Message, myresponse2, Nothing)
                                                            End Try
                                                        End If
                                                    End If
                                                Else
                                                    ' A "429" status gets its own red message. Every
                                                    ' other failure, including "0" and "-1", shows
                                                    ' "Unknown error", and both return False with
                                                    ' returncode left for the caller.
                                                    If returncode = "429" Then
                                                        myresponse.Text = "429 Timeout encountered when importing file " & strdisplaypath
                                                        myresponse.ForeColor = Color.Red
                                                        myresponse.EnsureVisible()

                                                        WriteLog(bolLog, "ERROR: 429 timeout error importing file " & strdisplaypath)
                                                        WriteException("ERROR: 429 timout error importing file " & strdisplaypath, Nothing, Nothing)
                                                        ImportFile = False
                                                    Else
                                                        myresponse.Text = "Unknown error encountered when importing file " & strdisplaypath
                                                        myresponse.ForeColor = Color.Red
                                                        myresponse.EnsureVisible()

                                                        WriteLog(bolLog, "ERROR: Unknown error importing file " & strdisplaypath)

                                                        WriteException("ERROR: Unknown error importing file " & strdisplaypath, Nothing, Nothing)
                                                        ImportFile = False
                                                    End If
                                                End If
                                            Else
                                                ' The message names strdocclass, the drop-down
                                                ' value, even when the class that was checked came
                                                ' from the caller's profile.
                                                myresponse.Text = "Import aborted, required fields not found for doc class " & strdocclass & " " & filepath
                                                myresponse.ForeColor = Color.Red
                                                myresponse.EnsureVisible()
                                                ImportFile = False
                                            End If


                                        Case Else
                                    End Select
                                Else
                                    ' Duplicates count toward totalduplicatedocs. The message
                                    ' reads "database" and "document_number" from
                                    ' objextratdocattr, the object handed to the duplicate check
                                    ' above.
                                    totalduplicatedocs += 1
                                    If importtype = "zip" Then
                                        myresponse.Text = "Document not imported: Duplicate found " & objextratdocattr("database") & "." & objextratdocattr("document_number") & " from ZIP folder " & foldername & ": " & docname
                                        WriteLog(bolLog, "Document not imported: Duplicate found " & objextratdocattr("database") & "." & objextratdocattr("document_number") & " from ZIP folder " & foldername & ": " & docname)
                                    Else
                                        myresponse.Text = "Document not imported: Duplicate found " & objextratdocattr("database") & "." & objextratdocattr("document_number") & " " & strdisplaypath
                                        WriteLog(bolLog, "Document not imported: Duplicate found " & objextratdocattr("database") & "." & objextratdocattr("document_number") & " " & strdisplaypath)
                                    End If

                                    myresponse.ForeColor = Color.Gray
                                    myresponse.EnsureVisible()
                                    ImportFile = False
                                    ' "200" marks the duplicate as handled rather than failed,
                                    ' matching the codes set for other skips.
                                    returncode = "200"
                                    ' When "delete duplicates" is on, the source file is removed
                                    ' even though nothing was uploaded. A delete failure is logged
                                    ' and the function still returns False.
                                    If chkDeleteDuplicates.Checked Then
                                        Try
                                            File.Delete(filepath)

                                            WriteLog(bolLog, "Source file deleted (document already imported) " & strdisplaypath)
                                            myresponse.Text = "Source file deleted (document already imported) " & strdisplaypath
                                            myresponse.ForeColor = Color.BlueViolet
                                            myresponse.EnsureVisible()
                                        Catch ex As Exception

                                            WriteLog(bolLog, "ERROR: Unable to delete source file " & strdisplaypath & " " & ex.Message)
                                            myresponse2 = WriteException("Unable to delete source file: " & strdisplaypath, Nothing, Nothing)
                                            WriteException(ex.Message, myresponse2, Nothing)
                                        End Try
                                    End If
                                End If
                            Else
                                ' An extension that the type lookup rejects is skipped. The
                                ' tooltip and the exception entry tell the user to register that
                                ' extension as a file type on the server side before retrying.
                                totalskippedimportededdocs += 1
                                myresponse.Text = "File extension not configured for import " & strdisplaypath
                                myresponse.ForeColor = Color.Red
                                myresponse.EnsureVisible()
                                myresponse.ToolTipText = "To import these files, create a new File Type in the iManage Control Center with " & doctype.ToUpper & " set as the App Extension"


                                WriteLog(bolLog, "ERROR: File extension not configured for import " & strdisplaypath)
                                myresponse2 = WriteException("File extension not configured for import " & strdisplaypath, Nothing, Nothing)
                                WriteException("To import these files, create a new File Type in the iManage Control Center with " & doctype.ToUpper & " set as the App Extension", myresponse2, Nothing)

                                ImportFile = False
                                returncode = "200"
                            End If
                        Else
                            ' Zero-length files are never uploaded. They are counted as skipped
                            ' with returncode "200".
                            totalskippedimportededdocs += 1
                            myresponse.Text = "Zero byte file will not be imported " & strdisplaypath
                            myresponse.ForeColor = Color.Red
                            myresponse.EnsureVisible()

                            WriteLog(bolLog, "ERROR: Zero byte file will not be imported " & strdisplaypath)
                            myresponse2 = WriteException("Zero byte file will not be imported " & strdisplaypath, Nothing, Nothing)
                            returncode = "200"
                            ImportFile = False
                        End If
                    Else
                        ' Names starting with "~" are treated as temporary files and skipped
                        ' before any other check. They are counted as skipped with returncode
                        ' "200".
                        totalskippedimportededdocs += 1
                        myresponse.Text = "temp file will not be imported " & strdisplaypath
                        myresponse.ForeColor = Color.Red
                        myresponse.EnsureVisible()

                        WriteLog(bolLog, "ERROR: temp file will not be imported " & strdisplaypath)
                        myresponse2 = WriteException("temp file will not be imported " & strdisplaypath, Nothing, Nothing)

                        ImportFile = False
                        returncode = "200"
                    End If

                Else
                    ' A missing folder sets no returncode and adds to no total. ImportFile stays
                    ' False from its earlier default, and the row turns red.
                    WriteLog(bolLog, "ERROR: Unable to find folder " & folderid & "not found " & strdisplaypath)

                    WriteException("ERROR: Unable to find folder id " & folderid & " " & strdisplaypath, Nothing, Nothing)

                    myresponse.Text = "Import aborted, cannot find folder " & folderid & " " & strdisplaypath
                    myresponse.ForeColor = Color.Red
                    myresponse.EnsureVisible()
                End If
            End If

        Catch ex As Exception

            ' Any unexpected exception, including a rethrown upload failure, ends here. The error
            ' line comes from GetErrorLine, a new red row is added, and the function returns False
            ' with returncode holding whatever was set before the failure.
            Dim strErrLine As String = GetErrorLine(ex)
            WriteLog(bolLog, "ERROR: in ImportFile: Line number " & strErrLine & " : " & ex.Message)

            myresponse = lvProgress.Items.Add("ERROR importing file " & strdisplaypath)
            myresponse.ForeColor = Color.Red
            myresponse.EnsureVisible()

            WriteLog(bolLog, "ERROR importing file " & strdisplaypath)
            myresponse2 = WriteException("File not imported " & strdisplaypath, Nothing, Nothing)
            WriteException(ex.Message, myresponse2, Nothing)
            WriteException("Line Number: " & strErrLine, myresponse2, Nothing)


            ImportFile = False
        End Try
        ' Runs on every path except the early abort returns, so the last row update is drawn
        ' before control goes back to the caller.
        Application.DoEvents()
    End Function

End Class
