' Reads and appends document-trace records in the linked payroll database's sys_DocumentTrace
' table, converting each row to and from a KLogFileEntry. Each public method first points the
' shared Dac data layer at the settings' LinkedDataPath, then queries or executes through it. The
' list writer reuses the single-entry writer, and the single-entry writer gets its INSERT text and
' parameters from CreateCommandAndParameters.
Imports System.Text
Imports System.Data.Common
Imports AEDataAccessLayer
Imports AEDataAccessLayer.Dac


Public Class PayrollLogFileContext
  Inherits absKLogFile


  ''' <summary>
  ''' Returns every row of sys_DocumentTrace as a KLogFileEntry, or an empty list when the table has
  ''' no rows.
  ''' </summary>
  Public Overrides Function ReadLogFile(pComms As absApplicationSettings) As List(Of KLogFileEntry)
    Dim ReturnList As New List(Of KLogFileEntry)( )
    Dim aRowdt As DataTable = Nothing
    Dim aRowdr As DataRow = Nothing


    ' Dac is shared, so its DataPath is set before each query to target this company's linked
    ' database.
    Dac.DataPath = pComms.LinkedDataPath
    aRowdt = Dac.ExecDataTable("SELECT [RefNo],[Emp_RefNo],[Template],[DateCreated],[CreatedBy],[Location],[StageNumber],[Stagetext],[Filename] FROM sys_DocumentTrace")
    If aRowdt.Rows.Count > 0 Then
      For Each aRowdr In aRowdt.Rows
        ' IIf evaluates both branches, so each DBNull is replaced before CType runs: numbers
        ' become 0, strings become "", and DateCreated becomes the default Date value.
        Dim logfileEntry As New KLogFileEntry(CType(IIf(IsDBNull(aRowdr("Refno")), 0, aRowdr("Refno")), Long),
                                              CType(IIf(IsDBNull(aRowdr("EMP_RefNo")), 0, aRowdr("EMP_RefNo")), Long),
                                              CType(IIf(IsDBNull(aRowdr("Template")), "", aRowdr("Template")), String),
                                              CType(IIf(IsDBNull(aRowdr("DateCreated")), Nothing, aRowdr("DateCreated")), Date),
                                              CType(IIf(IsDBNull(aRowdr("CreatedBy")), "", aRowdr("CreatedBy")), String),
                                              CType(IIf(IsDBNull(aRowdr("Location")), "", aRowdr("Location")), String),
                                              CType(IIf(IsDBNull(aRowdr("StageNumber")), 0, aRowdr("StageNumber")), Long),
                                              CType(IIf(IsDBNull(aRowdr("StageText")), "", aRowdr("StageText")), String),
                                              CType(IIf(IsDBNull(aRowdr("Filename")), "", aRowdr("Filename")), String))
        ReturnList.Add(logfileEntry)
      Next
    End If

    aRowdt = Nothing
    aRowdr = Nothing
    Return ReturnList
  End Function

  ''' <summary>
  ''' Inserts one entry and returns the success flag reported by Dac.ExecNonQueryParam.
  ''' </summary>
  Public Overrides Function WriteLogFile(pComms As absApplicationSettings, pLogfileEntry As KLogFileEntry) As Boolean
    Dim WasAdded As Boolean = False

    Dac.DataPath = pComms.LinkedDataPath
    Dim CompAndParams As CommandAndParameters = CreateCommandAndParameters(pLogfileEntry)

    If Dac.ExecNonQueryParam(CompAndParams.SqlCommand, CompAndParams.SQLParams) Then
      WasAdded = True
    End If

    Return WasAdded
  End Function


  ''' <summary>
  ''' Writes each entry in turn and returns how many inserts failed, so 0 means all succeeded or the
  ''' list was empty; a failure does not stop the remaining writes.
  ''' </summary>
  Public Overrides Function WriteLogFile(pComms As absApplicationSettings, pLogfileList As List(Of KLogFileEntry)) As Long
    Dim WasAdded As Boolean = True
    Dim Errors As Long = 0L

    If pLogfileList.Count > 0 Then
      For Each Record As KLogFileEntry In pLogfileList
        WasAdded = WriteLogFile(pComms, Record)
        If Not WasAdded Then
          Errors += 1
        End If
      Next
    End If

    Return Errors
  End Function

  Private Function CreateCommandAndParameters(pLogfileEntry As KLogFileEntry) As CommandAndParameters
    Dim strSQL As New StringBuilder
    Dim strParams As New StringBuilder
    ' The upper bound 7 gives eight slots (0 to 7), one per inserted column.
    Dim paramlist(7) As DbParameter

    strSQL.Append("INSERT INTO sys_DocumentTrace (")
    strParams.Append(" VALUES(")

    strSQL.Append("[EMP_RefNo], ")
    paramlist(0) = Parameter("@EMPRefNo", pLogfileEntry.Emp_RefNo)
    strParams.Append("@EMPRefNo, ")

    strSQL.Append("[Template], ")
    paramlist(1) = Parameter("@Template", pLogfileEntry.Template)
    strParams.Append("@Template, ")

    strSQL.Append("[DateCreated], ")
    paramlist(2) = Parameter("@DateCreated", pLogfileEntry.DateCreated)
    strParams.Append("@DateCreated, ")

    strSQL.Append("[CreatedBy], ")
    paramlist(3) = Parameter("@CreatedBy", pLogfileEntry.CreatedBy)
    strParams.Append("@CreatedBy, ")

    strSQL.Append("[Location], ")
    paramlist(4) = Parameter("@Location", pLogfileEntry.Location)
    strParams.Append("@Location, ")

    strSQL.Append("[StageNumber], ")
    paramlist(5) = Parameter("@StageNum", pLogfileEntry.StageNumber)
    strParams.Append("@StageNum, ")


    strSQL.Append("[StageText], ")
    paramlist(6) = Parameter("@StageText", pLogfileEntry.StageText)
    strParams.Append("@StageText, ")

    ' The last column closes the column list, and the last placeholder below closes VALUES, so
    ' neither has a trailing comma.
    strSQL.Append("[FileName]) ")
    paramlist(7) = Parameter("@Filename", pLogfileEntry.sFilename)
    strParams.Append("@Filename) ")

    strSQL.Append(strParams.ToString)
    Dim ReturnCommand As New CommandAndParameters(strSQL.ToString, paramlist)

    Return ReturnCommand
  End Function
End Class
