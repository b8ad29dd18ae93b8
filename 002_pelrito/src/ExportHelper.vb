Imports System.IO

''' <summary>Helpers shared by the exporters: class lists of a JFL, photo paths, job headers.</summary>
Public Class ExportHelper

  Public Class ClassSummaryType
    Public sClass As String
    Public iCount As Integer
  End Class

  ''' <summary>A field of a form definition; only its name is read (type, size, decimals are not).</summary>
  Public Class FieldDefEntry
    Public sFieldName As String
    Public Sub New(sName As String, sType As String, sSize As String, iDec As Integer)
      sFieldName = sName
    End Sub
  End Class

  ' Folder the photos of the current export/commit are looked for in first (set by ReadJPGOptions).
  Private _sJPGFolder As String = ""

  ''' <summary>One entry per _CLASS of the JFL file, in first-seen order, with its record count.</summary>
  Public Function ExtractClassList(sJFL As String) As List(Of ClassSummaryType)
    Dim lRet As New List(Of ClassSummaryType)
    For Each sLine As String In pelritoUtils.ReadAllLines(sJFL)
      Dim sClass As String = pelritoUtils.ExtractJSONfield("_CLASS", sLine)
      If sClass = "" Then Continue For
      Dim c As ClassSummaryType = lRet.Find(Function(x) x.sClass = sClass)
      If c Is Nothing Then
        c = New ClassSummaryType With {.sClass = sClass}
        lRet.Add(c)
      End If
      c.iCount += 1
    Next
    Return lRet
  End Function

  ''' <summary>Takes the folder of the export (or of the data source) as the first place to find photos in.</summary>
  Public Sub ReadJPGOptions(sFolder As String)
    _sJPGFolder = sFolder
  End Sub

  ''' <summary>A photo value (file name) to its full path: in the folder given to ReadJPGOptions when it is there,
  ''' otherwise in the image library. Values that already hold a folder are returned as they are.</summary>
  Public Function ExpandPathToJPG(sValue As String) As String
    If sValue.Contains("\") OrElse sValue.Contains("/") Then Return sValue
    If _sJPGFolder <> "" AndAlso File.Exists(_sJPGFolder & "\" & sValue) Then Return _sJPGFolder & "\" & sValue
    Return pelritoUtils.GetMyDaldarixDesktopImageLibraryFolder() & "\" & sValue
  End Function

  ''' <summary>The first line of a JFL, ending "}," like every record line.</summary>
  Public Shared Function mkJobHeader(sName As String, sFieldUser As String, sCompany As String) As String
    Return "{" & mkJSONpair("Name", sName) & "," & mkJSONpair("User", sFieldUser) & "," &
      mkJSONpair("DateCreated", pelritoUtils.StandardDate(Date.Now)) & "," &
      mkJSONpair("TimeCreated", Date.Now.ToString("HH:mm:ss")) & "," & mkJSONpair("Company", sCompany) & "},"
  End Function

  Public Shared Function mkJSONpair(sKey As String, sValue As Object) As String
    Return pelritoUtils.mkJSONpair(sKey, sValue)
  End Function

End Class
