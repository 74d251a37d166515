' Works out where payroll Word templates and generated documents live, and saves those locations
' back. The master template folder comes from a DataPath setting in an INI file in the Windows
' folder. The company-specific template folder and the fallback output folder are siblings of the
' linked data file. The output folder is stored in sys_Company. The constructor computes all three
' paths once, and Save persists the output path to the database and the specific template path to
' Company.ini.
Imports System.Data.Common
Imports AEDataAccessLayer
Imports AEDataAccessLayer.Dac
Partial Public Class PayrollTemplatesContext
  Inherits absTemplates


  ''' <summary>
  ''' The settings and company must be stored before the Get calls, because those calls read
  ''' m_Comms.
  ''' </summary>
  Public Sub New(pComms As absApplicationSettings, pCompany As absCompany)
    m_Comms = pComms
    m_Company = pCompany

    m_MasterPath = GetMasterTemplatePath()
    m_SpecificPath = GetSpecificTemplatePath()
    m_OutputPath = GetOutputPath()

  End Sub

  ''' <summary>
  ''' Reads Controls/DataPath from the INI file and ensures a non-blank result ends in a backslash.
  ''' It returns "" when the setting is absent.
  ''' </summary>
  Private Function GetGeneralDataPath() As String
    Dim sPath As String = String.Empty

    Dim FInfo As New INIFile(System.Environment.GetFolderPath(Environment.SpecialFolder.Windows) & "\" & "LANVIRIA PAYROLL.INI")
    sPath = FInfo.GetString("Controls", "DataPath", "")

    If Not String.IsNullOrEmpty(sPath.Trim) AndAlso Not sPath.EndsWith("\") Then
      sPath += "\"
    End If

    Return sPath
  End Function


  Protected Overrides Function GetSpecificTemplatePath() As String

    Dim sPath As String = String.Empty
    Dim nPos As Long

    ' Keeps LinkedDataPath up to and including its last backslash. For example, C:\Pay\Data\co.mdb
    ' becomes C:\Pay\Data\Templates\. With no backslash, the result stays "".
    nPos = InStrRev(m_Comms.LinkedDataPath, "\")
    If nPos > 0 Then
      sPath = m_Comms.LinkedDataPath.Substring(0, CInt(nPos)) + "Templates\"
      Trytocreatepath(sPath)
    End If

    Return sPath
  End Function

  Protected Overrides Function WriteSpecificTemplatePath() As Boolean
    Dim FileWasWritten As Boolean = False
    Dim GeneralDP As String = GetGeneralDataPath()

    ' The path is written under a section named after the company. The method returns True even
    ' when no general data path exists and nothing is written.
    Try
      ' Dont Write if the path is not found in the win\key file.
      If GeneralDP <> "" Then
        Dim FInfo As New INIFile(GeneralDP & "Company.ini")
        FInfo.WriteString(m_Company.CompanyName, "SpecificTemplatePath", SpecificPath)
      End If

      FileWasWritten = True

    Catch ex As Exception
      Throw ex
    End Try

    Return FileWasWritten
  End Function


  Private Function GetNewDocPath() As String
    Dim sPath As String = String.Empty
    Dim nPos As Long

    nPos = InStrRev(m_Comms.LinkedDataPath, "\")
    If nPos > 0 Then
      sPath = m_Comms.LinkedDataPath.Substring(0, CInt(nPos)) + "DOCUMENTS\"
      Trytocreatepath(sPath)
    End If
 
    Return sPath

  End Function


  Protected Overrides Function GetOutputPath() As String
    Dim sPath As String = String.Empty
    Dim aRowdt As DataTable = Nothing
    Dim aRowdr As DataRow = Nothing

    Try
      Dac.DataPath = m_Comms.LinkedDataPath

      ' Only the first sys_Company row is read. A missing row or a DBNull value leaves sPath as ""
      ' and triggers the DOCUMENTS fallback.
      aRowdt = Dac.ExecDataTable("SELECT DOCXSAVELOCATION FROM sys_Company")
      If aRowdt.Rows.Count <> 0 Then
        aRowdr = aRowdt.Rows(0)
        sPath = CType(IIf(aRowdr("DOCXSAVELOCATION").Equals(DBNull.Value), "", aRowdr("DOCXSAVELOCATION")), String)
      End If

      ' Safety Net Default Searches used to set up path above.
      If sPath = "" Then
        sPath = GetNewDocPath()
      End If

      aRowdt = Nothing
      aRowdr = Nothing
    Catch ex As Exception
      Throw ex
    End Try

    Return sPath
  End Function

  Protected Overrides Function WriteOutputPath() As Boolean
    Dim FileWasWritten As Boolean = False

    Try
      Dac.DataPath = m_Comms.LinkedDataPath
      Dim paramlist() As DbParameter = {Parameter("@OutputPath", m_OutputPath)}
      ' The UPDATE has no WHERE clause and so sets every sys_Company row. It counts as written
      ' when at least one row changed.
      FileWasWritten = Not (Dac.ExecNonQueryParamNoScalar("UPDATE sys_Company SET DOCXSAVELOCATION = @OutputPath", paramlist) = 0)
    Catch ex As Exception
      Throw ex
    End Try

    Return FileWasWritten
  End Function



  Public Overrides Function Save() As Boolean
    Dim BothFilesWritten As Boolean = False

    Dim WasWritten As Boolean = WriteOutputPath()
    ' WriteOutputPath has already run, so both writes happen. The result is True only when both
    ' succeed.
    BothFilesWritten = WriteSpecificTemplatePath() And WasWritten

    Return BothFilesWritten
  End Function


  Protected Overrides Function GetMasterTemplatePath() As String
    Dim sPath As String = String.Empty
    Dim BasePath As String = GetGeneralDataPath()

    ' When the general data path is "", this yields the relative path "Templates\".
    Trytocreatepath(BasePath & "Templates\")
    sPath = BasePath & "Templates\"

    Return sPath
  End Function


  ''' <summary>
  ''' Exceptions from directory creation are swallowed, so callers receive their path whether or not
  ''' the folder could be created.
  ''' </summary>
  Private Sub Trytocreatepath(ByVal sPath As String)
    If Not IO.Directory.Exists(sPath) Then
      Try
        IO.Directory.CreateDirectory(sPath)
      Catch ex As Exception
      End Try
    End If
  End Sub
End Class
