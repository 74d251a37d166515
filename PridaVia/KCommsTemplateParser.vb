' Fills a copy of a Word template with one employee's details, the employer's details and today's
' date. setBookmarks must run first: it loads the parallel fBookmarks and fBookMarkValues arrays
' from the first data-table row, the company object and the clock. ProcessBookmarks then copies
' the template to a free file name under the save path and opens the copy with the Open XML SDK.
' It hands the copy's body to replaceBookmarkFieldsWithValues, which finds MERGEFIELD fields,
' parses their names with GetFieldName and writes the values that getFieldValue looks up. Failures
' are rethrown wrapped in an Exception whose message names the method and step.
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Wordprocessing
Imports System.Text.RegularExpressions

Public Class KCommsTemplateParser


    Private m_TemplatePath As String = String.Empty
    Private m_SavePath As String = String.Empty
    ''' <summary>
    ''' Only the first row is read, both for the employee values and for the output file name.
    ''' </summary>
    Private m_DataTable As DataTable
    ''' <summary>
    ''' Field names of the template in fixed slots 0 to 23; a merge field is filled only if its name
    ''' is in this list. Slot 22 is assigned twice in setBookmarks, and the later value,
    ''' AEDeferDate, is the one kept.
    ''' </summary>
    Private fBookmarks(23) As String
    ''' <summary>
    ''' Values parallel to fBookmarks: the value for fBookmarks(i) is at fBookMarkValues(i), so both
    ''' arrays must keep the same slot order.
    ''' </summary>
    Private fBookMarkValues(23) As String
    Private m_Company As AEShared.absCompany




    ''' <summary>
    ''' Only stores the arguments; nothing is read until setBookmarks and then ProcessBookmarks run.
    ''' </summary>
    Sub New(ByVal pTemplatePath As String, ByVal pSavePath As String, ByVal pDataTable As DataTable, ByVal pCompany As AEShared.absCompany)

        m_TemplatePath = pTemplatePath
        m_SavePath = pSavePath
        m_DataTable = pDataTable
        m_Company = pCompany

    End Sub

    ''' <summary>
    ''' Rebuilds both arrays on each call. With no data rows the names are still set but every value
    ''' stays Nothing, so matched fields receive no text.
    ''' </summary>
    Sub setBookmarks()


        Dim lRow As DataRow = Nothing

        Try

            fBookmarks(0) = "EmployeeTitle"
            fBookmarks(1) = "EmployeeForename"
            fBookmarks(2) = "EmployeeSurname"

            fBookmarks(3) = "EmployeeAddress1"
            fBookmarks(4) = "EmployeeAddress2"
            fBookmarks(5) = "EmployeeAddress3"
            fBookmarks(6) = "EmployeeAddress4"

            fBookmarks(7) = "EmployeePostcode"

            fBookmarks(8) = "EmployeeEnrolmentDate"

            fBookmarks(22) = "EmployeeDeferralDate"

            fBookmarks(9) = "EmployerContactTitle"
            fBookmarks(10) = "EmployerContactForename"
            fBookmarks(11) = "EmployerContactSurname"
            fBookmarks(12) = "EmployerAddress1"
            fBookmarks(13) = "EmployerAddress2"
            fBookmarks(14) = "EmployerAddress3"
            fBookmarks(15) = "EmployerAddress4"
            fBookmarks(16) = "EmployerPostcode"
            fBookmarks(17) = "EmployerCompanyName"

            fBookmarks(18) = "PensionProviderName"

            fBookmarks(19) = "DateShort"
            fBookmarks(20) = "DateMedium"
            fBookmarks(21) = "DateLong"
            fBookmarks(22) = "AEDeferDate"

            fBookmarks(23) = "AEStagingDate"

            ' Clears values from any earlier call so slots the data does not supply do not keep
            ' old text.
            For lS As Integer = 0 To 23
                fBookMarkValues(lS) = Nothing
            Next
            'set values


            If m_DataTable.Rows.Count > 0 Then
                lRow = m_DataTable.Rows(0)

                ' Only columns present in the table are read here, so a table without, say, a
                ' Title column leaves that slot Nothing instead of failing. Names are compared in
                ' lower case, and DBNull becomes an empty string.
                For lC As Integer = 0 To m_DataTable.Columns.Count - 1

                    Select Case m_DataTable.Columns(lC).ColumnName.ToLower

                        Case "title"
                            fBookMarkValues(0) = IIf(lRow("Title").Equals(DBNull.Value), "", lRow("Title"))
                        Case "forename"
                            fBookMarkValues(1) = IIf(lRow("Forename").Equals(DBNull.Value), "", lRow("Forename"))
                        Case "surname"
                            fBookMarkValues(2) = IIf(lRow("Surname").Equals(DBNull.Value), "", lRow("Surname"))
                        Case "aeassesmentdate"
                            ' The assessment date column fills slot 8, whose field name is
                            ' EmployeeEnrolmentDate.
                            fBookMarkValues(8) = IIf(lRow("AEASSESMENTDATE").Equals(DBNull.Value), "", lRow("AEASSESMENTDATE"))
                        Case "pensionprovidername"
                            fBookMarkValues(18) = IIf(lRow("PensionProviderName").Equals(DBNull.Value), "", lRow("PensionProviderName"))

                    End Select

                Next

                ' Non-empty address lines and the postcode are packed into consecutive slots from
                ' 3, so blanks leave no gaps. Example: ADDRESS1 "1 High St", ADDRESS2 empty,
                ' ADDRESS3 "Leeds", ADDRESS4 empty, postcode "LS1 1AA" gives slot 3 "1 High St",
                ' slot 4 "Leeds" and slot 5 "LS1 1AA", and slots 6 and 7 become empty. The
                ' postcode reaches EmployeePostcode only when all four lines are filled. These
                ' columns are read directly, so a missing one throws.
                Dim loI As Integer = 3
                If Not String.IsNullOrEmpty(lRow("ADDRESS1").ToString) Then
                    fBookMarkValues(loI) = lRow("ADDRESS1")
                    loI = loI + 1
                End If
                If Not String.IsNullOrEmpty(lRow("ADDRESS2").ToString) Then
                    fBookMarkValues(loI) = lRow("ADDRESS2")
                    loI = loI + 1
                End If
                If Not String.IsNullOrEmpty(lRow("ADDRESS3").ToString) Then
                    fBookMarkValues(loI) = lRow("ADDRESS3")
                    loI = loI + 1
                End If
                If Not String.IsNullOrEmpty(lRow("ADDRESS4").ToString) Then
                    fBookMarkValues(loI) = lRow("ADDRESS4")
                    loI = loI + 1
                End If
                If Not String.IsNullOrEmpty(lRow("postcode").ToString) Then
                    fBookMarkValues(loI) = lRow("postcode")
                    loI = loI + 1
                End If

                ' Blanks any slot up to 7 not used by the packing; when all five values are
                ' present loI is 8 and the loop does nothing.
                For loJ As Integer = loI To 7
                    fBookMarkValues(loJ) = ""
                Next

                fBookMarkValues(9) = m_Company.ContactTitle
                fBookMarkValues(10) = m_Company.ContactForename
                fBookMarkValues(11) = m_Company.ContactSurname
                fBookMarkValues(12) = m_Company.Address1
                fBookMarkValues(13) = m_Company.Address2
                fBookMarkValues(14) = m_Company.Address3
                ' An empty fourth address line is stored as Nothing rather than an empty string.
                fBookMarkValues(15) = IIf(String.IsNullOrEmpty(m_Company.Address4), Nothing, m_Company.Address4)
                fBookMarkValues(16) = m_Company.Postcode
                fBookMarkValues(17) = m_Company.CompanyName

                ' Three forms of today's date for DateShort, DateMedium and DateLong; month names
                ' follow the current culture.
                fBookMarkValues(19) = Now.ToString("dd/MM/yyyy")
                fBookMarkValues(20) = Now.ToString("dd MMM yyyy")
                fBookMarkValues(21) = Now.ToString("dd MMMM yyyy")

                ' Slot 22 is empty for a company that does not defer, otherwise it holds the
                ' company's deferral date.
                If m_Company.Defer = False Then
                    fBookMarkValues(22) = ""
                Else

                    fBookMarkValues(22) = m_Company.DeferDate
                End If

                fBookMarkValues(23) = m_Company.AEStaging

            End If


        Catch ex As Exception
            Throw New Exception("KCommsTemplateParser : setBookMarks()", ex)

        End Try


    End Sub


    ''' <summary>
    ''' Returns the full path of the filled copy. The template file is only copied; all edits go to
    ''' the copy.
    ''' </summary>
    Function ProcessBookmarks() As String

        Dim lstrOutputFileName As String
        Dim lstrFilename As String
        Dim lstrSave As String
        Dim lintSlashPos, lintLen As Integer
        Dim pCount As Long = 1
        Dim lRow As DataRow = Nothing


        Try
            ''''Set value for next multiple file name

            lintSlashPos = InStrRev(m_TemplatePath, "\")
            ' The base name is the template's file name up to its first dot: C:\T\Letter.v2.docx
            ' gives Letter. A name with no dot makes InStr return 0, so Left gets -1 and throws,
            ' surfacing as the Copy Template exception.
            lintLen = Len(m_TemplatePath)
            lstrFilename = Mid(m_TemplatePath, lintSlashPos + 1, lintLen)
            lstrOutputFileName = Left(lstrFilename, InStr(1, lstrFilename, ".") - 1)
            If m_DataTable.Rows.Count > 0 Then
                lRow = m_DataTable.Rows(0)

                ' Surname and forename are appended straight after the base name and joined by an
                ' underscore, e.g. LetterSmith_John.
                lstrOutputFileName = lstrOutputFileName & IIf(lRow("Surname").Equals(DBNull.Value), "", lRow("Surname").ToString.Trim) & "_" & _
                                                                                        IIf(lRow("Forename").Equals(DBNull.Value), "", lRow("Forename").ToString.Trim)

            End If

            ' Separators in the short date and time are turned into underscores so they can sit in
            ' a file name, giving a name like LetterSmith_John_<date>_<time>(1).docx whose date
            ' and time parts follow the current culture.
            lstrSave = lstrOutputFileName & "_" & Replace(Now.ToShortDateString, "/", "_") & "_" & Replace(Now.ToShortTimeString, ":", "_") & "(" & pCount.ToString & ").docx"
            lstrFilename = m_SavePath & "\" & lstrSave

            ' Raises the bracketed counter until the name is free, so copies made within the same
            ' minute get (2), (3) and so on. Date and time are read again on each pass.
            Do While System.IO.File.Exists(lstrFilename)
                pCount = pCount + 1
                lstrSave = lstrOutputFileName & "_" & Replace(Now.ToShortDateString, "/", "_") & "_" & Replace(Now.ToShortTimeString, ":", "_") & "(" & pCount.ToString & ").docx"
                lstrFilename = m_SavePath & "\" & lstrSave
            Loop
            ' Copying throws if the save folder does not exist; the error is wrapped below.
            System.IO.File.Copy(m_TemplatePath, lstrFilename)

        Catch ex As Exception
            Throw New Exception("Template Parser : ProcessBookMarks() - Copy Template", ex)
        End Try

        Dim lTemplateDoc As WordprocessingDocument
        Dim lBody As Body

        Try
            ' Opened as editable so the replacements are written into the copy.
            lTemplateDoc = WordprocessingDocument.Open(lstrFilename, True)
            lBody = lTemplateDoc.MainDocumentPart.Document.Body

        Catch ex As Exception
            Throw New Exception("TemplateParser : ProcessBookMarks() - Opening Template", ex)
        End Try


        Try


            lTemplateDoc.MainDocumentPart.Document.Save()

            ' Uses the arrays filled by setBookmarks. If that was never called, every name slot is
            ' Nothing, so no field matches and each simple field is blanked instead.
            replaceBookmarkFieldsWithValues(lBody)
            lTemplateDoc.MainDocumentPart.Document.Save()

            lTemplateDoc.Close()
            ProcessBookmarks = lstrFilename


        Catch ex As Exception
            ' Disposes the document so the file is released before rethrowing; the partly
            ' processed copy is not deleted.
            lTemplateDoc.Dispose()
            Throw New Exception("Template Parser : ProcessBookMarks() - Main Process", ex)

        End Try

    End Function
    ''' <summary>
    ''' Reads the field instruction from a FieldCode (its inner text) or a SimpleField (its w:instr
    ''' attribute) and extracts the merge field name. Any other type throws; this check sits outside
    ''' the Try, so it is not wrapped there. Returns empty when the instruction is empty or does not
    ''' match.
    ''' </summary>
    Private Function GetFieldName(ByVal pField As Object) As String
        Dim fieldName As String = String.Empty
        Dim fieldCodeText As String = String.Empty
        Dim fieldRegex As Regex = Nothing
        Dim regExMatch As Match = Nothing
        Dim fieldAttribute As DocumentFormat.OpenXml.OpenXmlAttribute
        If TypeOf pField Is FieldCode Then
            fieldCodeText = pField.InnerText
        ElseIf TypeOf pField Is SimpleField Then
            fieldAttribute = pField.GetAttribute("instr", "http://schemas.openxmlformats.org/wordprocessingml/2006/main")
            fieldCodeText = fieldAttribute.Value
        Else
            Throw New Exception("TemplateParser : GetFieldName() - Unknown Field object")
        End If
        Try

            ' The pattern takes optional whitespace, MERGEFIELD, then a name of letters, digits,
            ' underscores or #, followed by optional \* format, \b text-before and \f text-after
            ' switches. It is case-insensitive and anchored at the start, so ' MERGEFIELD Forename
            ' \* MERGEFORMAT ' gives Forename.
            fieldRegex = New Regex("^[\s]*MERGEFIELD[\s]+(?<name>[#\w]*){1}[\s]*(\\\*[\s]+(?<Format>[\w]*){1})?[\s]*(\\b[\s]+[""]?(?<PreText>[^\\]*){1})?[\s]*(\\f[\s]+[""]?(?<PostText>[^\\]*){1})?", RegexOptions.CultureInvariant Or RegexOptions.Compiled Or RegexOptions.ExplicitCapture Or RegexOptions.IgnoreCase Or RegexOptions.IgnorePatternWhitespace Or RegexOptions.Singleline)
            If Not String.IsNullOrEmpty(fieldCodeText) Then
                regExMatch = fieldRegex.Match(fieldCodeText)

                If regExMatch.Success Then
                    fieldName = regExMatch.Groups("name").ToString.Trim

                End If
            End If
            GetFieldName = fieldName
        Catch ex As Exception
            Throw New Exception("Template Parser : GetFieldName()", ex)
        End Try

    End Function

    ''' <summary>
    ''' Same parsing for an instruction already gathered as a string, used for complex fields.
    ''' Unlike the other overload it has a fallback when the pattern does not match.
    ''' </summary>
    Private Function GetFieldName(ByVal instruction As String) As String
        Dim fieldName As String = String.Empty
        Dim fieldRegex As New Regex("^[\s]*MERGEFIELD[\s]+(?<name>[#\w]*){1}[\s]*(\\\*[\s]+(?<Format>[\w]*){1})?[\s]*(\\b[\s]+[""]?(?<PreText>[^\\]*){1})?[\s]*(\\f[\s]+[""]?(?<PostText>[^\\]*){1})?", RegexOptions.CultureInvariant Or RegexOptions.Compiled Or RegexOptions.ExplicitCapture Or RegexOptions.IgnoreCase Or RegexOptions.IgnorePatternWhitespace Or RegexOptions.Singleline)
        If Not String.IsNullOrEmpty(instruction) Then
            Dim fieldMatch As Match = fieldRegex.Match(instruction)
            If fieldMatch.Success Then
                fieldName = fieldMatch.Groups("name").ToString.Trim
                'If we not have a mergefield in STD format then check for word quirk where mergefield converted to
                'past edit in word will have the format: .. MERGEFIELD  \* MERGEFORMAT 2005_001 \* MERGEFORMAT ..
                '2005_001 in this case would be the mergefield name
            ElseIf instruction.Contains("\* MERGEFORMAT ") Then
                ' The fallback result is not trimmed, so any text around the switch stays in the
                ' name.
                fieldName = instruction.Replace("\* MERGEFORMAT ", "")
            End If

        End If
        Return fieldName
    End Function


    ''' <summary>
    ''' Works in two passes per paragraph. The first handles complex fields, whose instruction is
    ''' spread over FieldCode elements and whose shown result is a «Name» text. The second handles
    ''' simple fields by rebuilding their first run. Names not in fBookmarks are left alone in the
    ''' first pass but blanked in the second.
    ''' </summary>
    Private Sub replaceBookmarkFieldsWithValues(ByVal docBody As Body)


        ' True while instruction text is being gathered across several FieldCode elements. It is
        ' declared outside the paragraph loop, so gathering can carry on into the next paragraph.
        Dim lbStartTextTyped As Boolean = False

        Dim lstrFieldCode As String = String.Empty

        Dim WRun As Run
        Dim lstrFieldName As String = String.Empty
        Dim lstrfieldValue As String = String.Empty

        Dim lRunFields As Text

        Dim lOpenXMLRun, lNewRun As Run

        Dim lstrFieldRunProperties As String = String.Empty

        ''''''''''Process One Simple Field

        WRun = Nothing
        lOpenXMLRun = Nothing

        Dim lstrText As String = String.Empty

        Dim lparagraph As Paragraph
        Dim lField As FieldCode
        Dim lrunText As Text
        Dim lSimpleField As SimpleField

        Try

            For Each lparagraph In docBody.Descendants(Of Paragraph)

                ' Instruction pieces are joined until the text contains "\* MERGEFORMAT ", which
                ' is taken as the end of a field. A field code without that switch keeps being
                ' joined with the ones that follow.
                For Each lField In lparagraph.Descendants(Of FieldCode)

                    If Not lbStartTextTyped Then
                        lstrFieldCode = lField.InnerXml
                        lbStartTextTyped = True

                    Else
                        lstrFieldCode = lstrFieldCode & lField.InnerXml
                    End If


                    'Get Field and Run Field that is starting

                    If lstrFieldCode.Contains("\* MERGEFORMAT ") Then
                        'stop writing the XML at the end of a Field
                        lbStartTextTyped = False

                        ' The list is checked with the trimmed name, but the untrimmed name is
                        ' used to build the «Name» text searched for below.
                        lstrFieldName = GetFieldName(lstrFieldCode)

                        'added so only bookmarklist are changed

                        If fBookmarks.Contains(Trim(lstrFieldName)) Then

                            lstrfieldValue = getFieldValue(lstrFieldName)

                            ' Every text in the paragraph equal to the placeholder, e.g.
                            ' «Forename», is overwritten, so repeats of the field in one paragraph
                            ' are all filled.
                            For Each lOpenXMLRun In lparagraph.Descendants(Of Run)

                                For Each lrunText In lOpenXMLRun.Descendants(Of Text).Where(Function(s) s.Text = "«" & lstrFieldName & "»")

                                    lrunText.Text = lstrfieldValue

                                Next
                            Next
                        End If
                    End If
                Next
                'remove bookmark names'
                'Using the Field template instead
                ' ------------------------------------------------
                'Fill the Bookmark Fields with Their Value
                '------------------------------------------------

                'changed this Function - Not providing correct output. Believe shp parameter not correct and interferring with Pensioner field
                'Added Double check for now - Working!!!!!'


                ' For doing the BookMark Text Replacement
                For Each lSimpleField In lparagraph.Descendants(Of SimpleField)

                    ' Get Field Name 

                    lstrFieldName = GetFieldName(lSimpleField)

                    ' After setBookmarks the list holds no empty name, so fields whose name could
                    ' not be parsed go to the else branch and are blanked.
                    If fBookmarks.Contains(lstrFieldName) Then

                        'get Field and Replace Value
                        'prepvious version
                        If Not String.IsNullOrEmpty(lstrFieldName) Then 'Checking Fields where blank

                            'Get FieldValue.........
                            lstrfieldValue = getFieldValue(lstrFieldName)


                            ' Both holders are reset for each field so nothing from an earlier
                            ' field is reused.
                            lstrFieldRunProperties = String.Empty
                            WRun = Nothing
                            ' Only the formatting of the first RunProperties found inside the
                            ' field is copied.
                            For Each lrunFormat As RunProperties In lSimpleField.Descendants(Of RunProperties)

                                'for the first run  - we expect a Run Tag from the Merge Field Code

                                lstrFieldRunProperties = lrunFormat.OuterXml


                                Exit For
                            Next

                            For Each lrf As Run In lSimpleField.Descendants(Of Run)

                                WRun = lrf

                                Exit For
                            Next

                            'For simple field, we are going to replace the bookmark field with the bookmark value

                            ' For each bm field, create a run of properties/run/text
                            '  Replace

                            If lstrFieldRunProperties <> "" And Not WRun Is Nothing Then

                                'Append bm Value

                                lRunFields = New Text(lstrfieldValue)

                                ' The new run carries the copied formatting and the value. It
                                ' replaces the field's first run, and any later runs of the field
                                ' stay as they were. A field without run properties is not
                                ' changed.
                                lNewRun = New Run 'clean out 

                                If Not String.IsNullOrEmpty(lstrFieldRunProperties) Then

                                    ' RunProperties is rebuilt from its outer XML string, giving a
                                    ' separate copy of the formatting.
                                    lNewRun.Append(New RunProperties(lstrFieldRunProperties)) 'Apend run properties
                                    lNewRun.Append(lRunFields)


                                End If

                                lSimpleField.ReplaceChild(Of Run)(lNewRun, WRun)


                            End If
                        End If ' added 14/11


                    Else

                        'remove simplefields which are not in the list. their values remain the same....
                        lstrText = String.Empty
                        ' Reset so a run found for an earlier field is not replaced here.
                        lOpenXMLRun = Nothing
                        For Each rp As RunProperties In lSimpleField.Descendants(Of RunProperties)

                            'for the first run  - we expect a Run Tag from the Merge Field Code

                            lstrText = rp.OuterXml

                            Exit For
                        Next

                        ' A simple field that is not in the list has its first run replaced by a
                        ' run with the same properties and empty text, so its shown result is
                        ' blanked. A field that holds no run is left as it is.
                        For Each rp As Run In lSimpleField.Descendants(Of Run)
                            lOpenXMLRun = rp
                            Exit For
                        Next

                        ' When no RunProperties was found, the replacement run is bare, with no
                        ' formatting and no text.
                        lNewRun = New Run
                        If Not String.IsNullOrEmpty(lstrText) Then
                            lNewRun.Append(New RunProperties(lstrText)) 'Apend run properties
                            lNewRun.Append(New Text(""))
                        End If
                        If Not lOpenXMLRun Is Nothing Then
                            lSimpleField.ReplaceChild(Of Run)(lNewRun, lOpenXMLRun)
                        End If

                    End If

                Next

            Next

        Catch ex As Exception
            Throw New Exception("Template Parser : replaceBookmarkFieldsWithValues()", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Finds the slot of bmark in fBookmarks and returns the value in the same slot, which may be
    ''' Nothing. A name not in the list gives index -1 and the array access throws, so callers check
    ''' the list first.
    ''' </summary>
    Private Function getFieldValue(ByVal bmark As String) As String

        Dim pos As Integer
        getFieldValue = String.Empty

        Try

            ' IndexOf returns the first equal name and compares case-sensitively.
            pos = Array.IndexOf(fBookmarks, bmark)

            getFieldValue = fBookMarkValues(pos)

        Catch ex As Exception
            Throw New Exception("Template Parser : getFieldValue()", ex)
        End Try

    End Function


End Class
