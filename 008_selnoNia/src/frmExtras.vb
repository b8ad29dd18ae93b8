' A partial form class holding thirty-eight link labels and a helper that maps a root file path to
' its highest-numbered exported segment. The helper builds the candidate names base(1).exported
' through base(100).exported beside the root file and returns the highest-numbered one found on
' disk. If none is found, it returns the root path itself. The helper only reads the file system
' and keeps no state between calls.
Partial Public Class frmExtras
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' WithEvents lets methods of this class handle these labels' events through Handles clauses.
    ''' </summary>
    Friend WithEvents LinkLabel35 As System.Windows.Forms.LinkLabel
    Friend WithEvents LinkLabel36 As System.Windows.Forms.LinkLabel
    Friend WithEvents LinkLabel37 As System.Windows.Forms.LinkLabel
    Friend WithEvents LinkLabel38 As System.Windows.Forms.LinkLabel
    Friend WithEvents LinkLabel39 As System.Windows.Forms.LinkLabel
    Friend WithEvents LinkLabel40 As System.Windows.Forms.LinkLabel
    Friend WithEvents LinkLabel41 As System.Windows.Forms.LinkLabel
    Friend WithEvents LinkLabel42 As System.Windows.Forms.LinkLabel
    Friend WithEvents LinkLabel43 As System.Windows.Forms.LinkLabel
    Friend WithEvents LinkLabel44 As System.Windows.Forms.LinkLabel
    Friend WithEvents LinkLabel45 As System.Windows.Forms.LinkLabel
    Friend WithEvents LinkLabel46 As System.Windows.Forms.LinkLabel
    Friend WithEvents LinkLabel47 As System.Windows.Forms.LinkLabel
    Friend WithEvents LinkLabel48 As System.Windows.Forms.LinkLabel
    Friend WithEvents LinkLabel49 As System.Windows.Forms.LinkLabel
    Friend WithEvents LinkLabel50 As System.Windows.Forms.LinkLabel
    Friend WithEvents LinkLabel51 As System.Windows.Forms.LinkLabel
    Friend WithEvents LinkLabel52 As System.Windows.Forms.LinkLabel
    Friend WithEvents LinkLabel53 As System.Windows.Forms.LinkLabel
    Friend WithEvents LinkLabel54 As System.Windows.Forms.LinkLabel
    Friend WithEvents LinkLabel55 As System.Windows.Forms.LinkLabel
    Friend WithEvents LinkLabel56 As System.Windows.Forms.LinkLabel
    Friend WithEvents LinkLabel57 As System.Windows.Forms.LinkLabel
    Friend WithEvents LinkLabel58 As System.Windows.Forms.LinkLabel
    Friend WithEvents LinkLabel59 As System.Windows.Forms.LinkLabel
    Friend WithEvents LinkLabel60 As System.Windows.Forms.LinkLabel
    Friend WithEvents LinkLabel61 As System.Windows.Forms.LinkLabel
    Friend WithEvents LinkLabel62 As System.Windows.Forms.LinkLabel
    Friend WithEvents LinkLabel63 As System.Windows.Forms.LinkLabel
    Friend WithEvents LinkLabel64 As System.Windows.Forms.LinkLabel
    Friend WithEvents LinkLabel65 As System.Windows.Forms.LinkLabel
    Friend WithEvents LinkLabel66 As System.Windows.Forms.LinkLabel
    Friend WithEvents LinkLabel67 As System.Windows.Forms.LinkLabel
    Friend WithEvents LinkLabel68 As System.Windows.Forms.LinkLabel
    Friend WithEvents LinkLabel69 As System.Windows.Forms.LinkLabel
    Friend WithEvents LinkLabel70 As System.Windows.Forms.LinkLabel
    Friend WithEvents LinkLabel71 As System.Windows.Forms.LinkLabel
    Friend WithEvents LinkLabel72 As System.Windows.Forms.LinkLabel

    'DEPLOY/EXTRACT/IMPORT TOOLS (*.exported and *.deployment)
    'Find the Last Segment file (*.fileextension or *.exported); note that if *.exported exists then we return that,
    'otherwise we return *.fileextension; if there are no (n) segments then we return *.fileextension
    Private Function FindLastSegmentName(sRootFile As String) As String
        ' This starts as the root path, so the root path comes back unchanged when no numbered
        ' segment exists.
        Dim sRootFileFound As String = sRootFile
        Dim sBaseName As String
        Dim I As Integer

        ' ChangeExtension with "" keeps the trailing period, so TrimEnd removes it:
        ' "C:\x\data.fileextension" becomes "C:\x\data." and then "C:\x\data", ready for
        ' "(n).exported" to be appended.
        sBaseName = IO.Path.ChangeExtension(sRootFile, "").TrimEnd("."c)
        'Arbitrary allow up to 100 segments
        For I = 1 To 100
            ' For sRootFile "C:\x\data.fileextension" and I = 3, this is "C:\x\data(3).exported";
            ' each pass costs one File.Exists call, so every call makes 100 of them.
            Dim sTestName As String = sBaseName & "(" & I.ToString & ").exported"
            ' The loop never exits early, so a later hit overwrites an earlier one: with (1) and
            ' (4) present and (2) and (3) absent, the result is (4); a segment numbered above 100
            ' is never seen.
            If IO.File.Exists(sTestName) Then
                sRootFileFound = sTestName
            End If
        Next

        ' The value is either the untouched root path or a .exported path built from the root's
        ' folder and base name.
        Return sRootFileFound
    End Function

End Class
