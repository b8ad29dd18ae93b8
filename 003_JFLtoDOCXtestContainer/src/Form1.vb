' A test form that drives clsJFLtoIceDOCX conversions in two ways: buttons run fixed conversions
' against paths set in code, and a one-shot timer started at load runs a single command. The
' command is a pipe-separated verb followed by paths, read from the process command line or, when
' that is empty, from a built-in value. The timer records a START entry through
' pelritoUtils.RecordPID, waits, dispatches on the leading verb to one converter method, and for a
' recognised verb records END and terminates the process. Each handler creates its own converter
' instance, so no converter state is shared between handlers.
Imports pelrito
Public Class Form1
    ''' <summary>
    ''' Runs one JFL to DOCX conversion by hand. JFLfilename is assigned repeatedly, so only the
    ''' last assignment reaches the converter. Once the converter returns, a message is shown and
    ''' the form is closed.
    ''' </summary>
    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        Dim JFLfilename As String = ""
        JFLfilename = "E:\rubbish\Downloads\a1 test.JFL"
        JFLfilename = "D:\my daldarix data\Inbox\surveyor.one\Whasset~small.JFL"
        JFLfilename = "C:\Users\devuser\Documents\Daldarix\MobileData\6 Example Close\6 Example Close.JFL"
        JFLfilename = "C:\Users\devuser\Documents\Daldarix\MobileData\08Jul-2248\08Jul-2248.JFL"
        JFLfilename = "C:\Users\devuser\Documents\Daldarix\MobileData\CL1\CL1.JFL"
        JFLfilename = "D:\my daldarix data\Inbox\Surveyor Two\19Oct-0934.JFL"
        JFLfilename = "D:\my daldarix data\Inbox\Surveyor Two\11 Sample Lane.JFL"
        JFLfilename = "D:\my daldarix data\Inbox\surveyor.one\WaltonLeDale.JFL"
        JFLfilename = "D:\my daldarix data\Inbox\surveyor.one\WILDNES(lathan.Ave-WaterlooRd)..jfl"
        JFLfilename = "D:\my daldarix data\Inbox\TelreVan\first job.JFL"
        JFLfilename = "C:\Users\devuser\Documents\Daldarix\CUSTOMERSETUPS\Rail Daldarix\DesktopData\Inbox\Unknown\MyFirstJob(1).exported"
        JFLfilename = "C:\Users\devuser\Documents\Daldarix\CUSTOMERSETUPS\SQLite Daldarix\Temp\Drag.JFL"
        JFLfilename = "D:\my daldarix data\Inbox\dev user\hawthorms.JFL"
        JFLfilename = "D:\my daldarix data\Inbox\dev user\streetasset.JFL"
        JFLfilename = "C:\Users\devuser\Documents\Daldarix\CUSTOMERSETUPS\QUALARIO Daldarix\DesktopData\Inbox\Test\02Nov-1044-0166 (1).JFL"
        JFLfilename = "C:\Users\devuser\Documents\Daldarix\Temp\Drag~636220046643643619.JFL"
        JFLfilename = "C:\Users\devuser2\Documents\Daldarix\MobileData\ParentWordDoc2\ParentWordDoc2.JFL"
        JFLfilename = "D:\My DaldaRix Accounts\PRITETOR DaldaRix\DesktopData\Inbox\B.Surveyor\02May-0853~8554.JFL"
        JFLfilename = "D:\My DaldaRix Accounts\Zennovex DaldaRix\DesktopData\Inbox\Sample Site Works\Sample Site Works.JFL"
        JFLfilename = "C:\daldarix\MasterConsoleData\LorriVex DaldaRix\TransferQueue\Inbox\nr5.JFL"
        JFLfilename = "C:\daldarix\MasterConsoleData\VALMEMEX DaldaRix\TransferQueue\Inbox\nr5.JFL"
        Dim DOCXfilename As String
        ' The output keeps the JFL's base name and gets a .docx extension inside the Exports
        ' folder. For example, "first job.JFL" becomes "D:\my daldarix data\Exports\first
        ' job.docx". GetFileNameWithoutExtension strips only the last extension.
        DOCXfilename = "D:\my daldarix data\Exports\" & System.IO.Path.GetFileNameWithoutExtension(JFLfilename) & ".docx"

        Dim converter As New clsJFLtoIceDOCX
        ' The Boolean result is not inspected, so "done!" appears whatever the converter returns.
        Dim result As Boolean = converter.ConvertJFLtoDOCX(JFLfilename, DOCXfilename)

        MsgBox("done!")
        Me.Close()
    End Sub
    ''' <summary>
    ''' Builds a title block from a DOCX template and a JFL file. Again, only the last assignment of
    ''' each variable is used.
    ''' </summary>
    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        Dim converter As New clsJFLtoIceDOCX
        Dim DOCXTemplate As String
        Dim JFLfilename As String = ""
        DOCXTemplate = "C:\Users\devuser\Documents\Daldarix\Temp\Print.DOCX"
        JFLfilename = "C:\Users\devuser\Documents\Daldarix\Temp\Print.DOCX"
        DOCXTemplate = "C:\Users\devuser\Documents\Daldarix\CUSTOMERSETUPS\TelvoDex Daldarix\Resources\Print.docx"
        JFLfilename = "C:\Users\devuser\Documents\Daldarix\CUSTOMERSETUPS\TelvoDex Daldarix\DesktopData\Inbox\FieldUser\Sample.JFL"
        ' The argument order is template first and JFL second, which is the reverse of
        ' ConvertJFLtoDOCX.
        Dim result As Boolean = converter.ProduceTitleBlock(DOCXTemplate, JFLfilename)

        MsgBox("done!")

    End Sub

    ''' <summary>
    ''' Generates a DOCX from a .JSN definition. The same call is used by the CREATEDOC command
    ''' below, which passes False instead of True as the third argument.
    ''' </summary>
    Private Sub Button3_Click(sender As Object, e As EventArgs) Handles Button3.Click
        Dim converter As New clsJFLtoIceDOCX
        Dim jsonFilename As String
        Dim docxFilename As String

        jsonFilename = "C:\Users\devuser\Documents\Daldarix\Forms\StreetLight.JSN"
        docxFilename = "C:\Users\devuser\Documents\Daldarix\Forms\Templates\StreetLight.DOCX"

        Dim result As Boolean = converter.GenerateDOCX(jsonFilename, docxFilename, True)


    End Sub

    ''' <summary>
    ''' Produces a combined DOCX from a JFL file and a template through ConvertJFLtoBRIRERACombined.
    ''' </summary>
    Private Sub Button4_Click(sender As Object, e As EventArgs) Handles Button4.Click
        Dim JFLfilename As String
        Dim docxTemplate As String
        Dim DOCXfilename As String
        Dim converter As New clsJFLtoIceDOCX

        JFLfilename = "C:\Users\devuser\Documents\Daldarix\CUSTOMERSETUPS\Gridco Daldarix\DesktopData\sample\MV Hazard CTA 11 NHC5427.jfl"
        JFLfilename = "C:\Users\devuser\Documents\Daldarix\CUSTOMERSETUPS\Gridco Daldarix\DesktopData\sample\Tests\MV Hazard  MFD U1 NHC5422.JFL"
        JFLfilename = "C:\Users\devuser\Documents\Daldarix\CUSTOMERSETUPS\Gridco Daldarix\DesktopData\sample\Tests\MV Hazard  MFD U1 NHC5422 Empty.JFL"
        docxTemplate = "C:\Users\devuser\Documents\Daldarix\CUSTOMERSETUPS\Gridco Daldarix\Forms\templates\MV Hazard Patrol Combined.docx"

        ' ChangeExtension replaces only the final extension, so the output lands beside the input.
        ' For example, "...NHC5422 Empty.JFL" becomes "...NHC5422 Empty.DOCX".
        DOCXfilename = System.IO.Path.ChangeExtension(JFLfilename, ".DOCX")

        Dim result As Boolean = converter.ConvertJFLtoBRIRERACombined(JFLfilename, docxTemplate, DOCXfilename)

        docxTemplate = "C:\Users\devuser\Documents\Daldarix\CUSTOMERSETUPS\Gridco Daldarix\Forms\templates\MV Hazard EO Report.docx"
        DOCXfilename = "C:\Users\devuser\Documents\Daldarix\CUSTOMERSETUPS\Gridco Daldarix\DesktopData\Exports\2.docx"

        MsgBox("done")
        Exit Sub
    End Sub


    ''' <summary>
    ''' Processes at most one command per run, then ends the process if the verb was recognised.
    ''' </summary>
    Private Sub TimerStart_Tick(sender As Object, e As EventArgs) Handles TimerStart.Tick
        ' The timer is disabled first so the handler does its work once rather than on every
        ' interval.
        TimerStart.Enabled = False
        Dim Cmd As String
        ' Command returns the raw argument string. Removing every double quote lets a caller quote
        ' paths that contain spaces: "DOCSHEETS|C:\a b\x.JFL|C:\out" becomes DOCSHEETS|C:\a
        ' b\x.JFL|C:\out. It also means no path can keep a quote character.
        Cmd = Command.Replace(Chr(34), "")

        ' With no arguments, a built-in command is used instead. Each assignment overwrites the
        ' one before it, so only the final line in this block takes effect.
        If Cmd = "" Then
            Cmd = "DOCSHEETS|C:\daldarix\MasterConsoleData\LorriVex DaldaRix\TransferQueue\pushed\nr5.JFL|C:\daldarix\MasterConsoleData\LorriVex DaldaRix\TransferQueue\exports"
            Cmd = "DOCSHEETS|C:\daldarix\MasterConsoleData\PriviTor DaldaRix\Temp\IISGEN.JFL|C:\daldarix\MasterConsoleData\PriviTor DaldaRix\TransferQueue\exports"

            Cmd = "DOCSHEETS|C:\daldarix\MasterConsoleData\VALMEMEX DaldaRix\Temp\IISGEN.JFL|C:\daldarix\MasterConsoleData\VALMEMEX DaldaRix\TransferQueue\exports"
            Cmd = "DOCSHEETS|C:\daldarix\MasterConsoleData\Calririas DaldaRix\Temp\IISGEN.JFL|C:\daldarix\MasterConsoleData\Calririas DaldaRix\TransferQueue\exports"

            Cmd = "DOCSHEETS|C:\daldarix\MasterConsoleData\VALMEMEX DaldaRix\Temp\IISGEN.JFL|C:\daldarix\MasterConsoleData\VALMEMEX DaldaRix\TransferQueue\exports"
            Cmd = "DOCSHEETS|C:\daldarix\MasterConsoleData\PriviTor DaldaRix\Temp\IISGEN.JFL|C:\daldarix\MasterConsoleData\PriviTor DaldaRix\TransferQueue\exports"

            Cmd = "DOCSHEETS|C:\daldarix\reportapp\Reports\Individual Templated DOCX report.JFL|C:\daldarix\reportapp\Reports\Individual Templated DOCX report.ZIP"

            Cmd = "DOCSHEETS|C:\daldarix\MasterConsoleData\VALMEMEX DaldaRix\Temp\IISGEN.JFL|C:\daldarix\MasterConsoleData\VALMEMEX DaldaRix\TransferQueue\exports"
            Cmd = "DOCSHEETS|C:\daldarix\MasterConsoleData\Tortetia DaldaRix\Temp\IISGEN.JFL|C:\daldarix\MasterConsoleData\Tortetia DaldaRix\TransferQueue\exports"

            Cmd = "DOCSHEETS|C:\daldarix\MasterConsoleData\VALTAVIASupport DaldaRix\Temp\IISGEN.JFL|C:\daldarix\MasterConsoleData\VALTAVIASupport DaldaRix\TransferQueue\exports"
            Cmd = "DOCSHEETS|C:\daldarix\MasterConsoleData\FennoNo DaldaRix\Temp\IISGEN.JFL|C:\daldarix\MasterConsoleData\FennoNo DaldaRix\TransferQueue\exports"

            Cmd = "COMPILEDOCX|C:\daldarix\reportapp\Reports\Compile DOCX report.JFL|C:\daldarix\reportapp\Reports\Compile DOCX report.DOCX"

            Cmd = "DOCSHEETS|C:\daldarix\masterconsoledata\RentaTro Daldarix\Temp\IISGEN.JFL|C:\daldarix\masterconsoledata\RentaTro Daldarix\TransferQueue\exports"
            Cmd = "DOCSHEETS|C:\daldarix\MasterConsoleData\BelleZa DaldaRix\Temp\IISGEN.JFL|C:\daldarix\MasterConsoleData\BelleZa DaldaRix\TransferQueue\exports"
            Cmd = "DOCSHEETS|C:\daldarix\masterconsoledata\Cydera Daldarix\Temp\IISGEN.JFL|C:\daldarix\masterconsoledata\Cydera Daldarix\TransferQueue\exports"

            Cmd = "DOCSHEETS|C:\daldarix\masterconsoledata\mivoVia Daldarix\Temp\IISGEN.JFL|C:\daldarix\masterconsoledata\mivoVia Daldarix\TransferQueue\exports"
            Cmd = "DOCSHEETS|C:\daldarix\masterconsoledata\ObsaTix Daldarix\Temp\IISGEN.JFL|C:\daldarix\masterconsoledata\ObsaTix Daldarix\TransferQueue\exports"

            Cmd = "DOCSHEETS|C:\daldarix\masterconsoledata\VALMEMEX Daldarix\Temp\IISGEN.JFL|C:\daldarix\masterconsoledata\VALMEMEX Daldarix\TransferQueue\exports"
            Cmd = "DOCSHEETS|C:\daldarix\masterconsoledata\MelroVia Daldarix\Temp\IISGEN.JFL|C:\daldarix\masterconsoledata\MelroVia Daldarix\TransferQueue\exports"
            Cmd = "DOCSHEETS|C:\daldarix\masterconsoledata\ZENDATRA Daldarix\Temp\IISGEN.JFL|C:\daldarix\masterconsoledata\ZENDATRA Daldarix\TransferQueue\exports"

            Cmd = "DOCSHEETS|C:\DaldaRix\masterconsoledata\CalririaUS DaldaRix\Temp\IISGEN.JFL|C:\DaldaRix\masterconsoledata\CalririaUS DaldaRix\TransferQueue\exports"
            Cmd = "DOCSHEETS|C:\daldarix\masterconsoledata\LorriVexStockport Daldarix\Temp\IISGEN.JFL|C:\daldarix\masterconsoledata\LorriVexStockport Daldarix\TransferQueue\exports"

            Cmd = "DOCSHEETS|C: \daldarix\masterconsoledata\ZENDATRA Daldarix\Temp\IISGEN.JFL|C: \daldarix\masterconsoledata\ZENDATRA Daldarix\TransferQueue\exports"

            Cmd = "CREATEDOC|C:\daldarix\masterconsoledata\Vallerix Daldarix\Forms\Templates\POI.docx"
            Cmd = "DOCSHEETS|C:\daldarix\masterconsoledata\Vallerix Daldarix\Temp\IISGEN.JFL|C:\daldarix\masterconsoledata\Vallerix Daldarix\TransferQueue\exports"

            Cmd = "CREATEDOC|C: \daldarix\MasterConsoleData\Playground DaldaRix\Forms\Templates\Incident.docx"
            Cmd = "DOCSHEETS|C:\daldarix\masterconsoledata\Playground Daldarix\Temp\IISGEN.JFL|C:\daldarix\masterconsoledata\Playground Daldarix\TransferQueue\exports"

            Cmd = "DOCSHEETS|C:\daldarix\masterconsoledata\RaldaNex Daldarix\Temp\IISGEN.JFL|C:\daldarix\masterconsoledata\RaldaNex Daldarix\TransferQueue\exports"
            Cmd = "COMPILEDOCX|C:\daldarix\reportapp\Reports\Compile DOCX report.JFL|C:\daldarix\reportapp\Reports\Compile DOCX report.DOCX"

            Cmd = "DOCSHEETS|C: \daldarix\masterconsoledata\PriviTor Daldarix\Temp\IISGEN.JFL|C: \daldarix\masterconsoledata\PriviTor Daldarix\TransferQueue\exports"
            Cmd = "DOCSHEETS|C:\daldarix\masterconsoledata\NORNENIA DaldaRix\Temp\IISGEN.JFL|C:\daldarix\masterconsoledata\NORNENIA DaldaRix\TransferQueue\exports"
            Cmd = "DOCSHEETS|C:\daldarix\masterconsoledata\BrileTra Daldarix\Temp\IISGEN.JFL|C:\daldarix\masterconsoledata\BrileTra Daldarix\TransferQueue\exports"
            Cmd = "DOCSHEETS|C:\daldarix\masterconsoledata\TorveNo Daldarix\Temp\IISGEN.JFL|C:\daldarix\masterconsoledata\TorveNo Daldarix\TransferQueue\exports"
            Cmd = "DOCSHEETS|C:\daldarix\masterconsoledata\KORECGROUP Daldarix\Temp\IISGEN.JFL|C:\daldarix\masterconsoledata\KORECGROUP Daldarix\TransferQueue\exports"
            Cmd = "DOCSHEETS|C:\daldarix\masterconsoledata\RalroRio Daldarix\Temp\IISGEN.JFL|C:\daldarix\masterconsoledata\RalroRio Daldarix\TransferQueue\exports"
            Cmd = "DOCSHEETS|C:\daldarix\masterconsoledata\MIROLIX Daldarix\Temp\IISGEN.JFL|C:\daldarix\masterconsoledata\MIROLIX Daldarix\TransferQueue\exports"
            Cmd = "DOCSHEETS|C:\daldarix\masterconsoledata\EvriRia Daldarix\Temp\IISGEN.JFL|C:\daldarix\masterconsoledata\EvriRia Daldarix\TransferQueue\exports"

            Cmd = "DOCXTOPDF|C:\daldarix\reportapp\Reports\Shift Report-v2.DOCX|C:\daldarix\reportapp\Reports\Shift Report-v2.pdf"
            Cmd = "PDFTOPNG|C:\Webdownloads\ImageMagick\samples\FloorPlan.PDF|C:\Webdownloads\ImageMagick\samples\FloorPlan.PNG"

            Cmd = "DOCSHEETS|C:\daldarix\masterconsoledata\BraraTor Daldarix\Temp\IISGEN.JFL|C:\daldarix\masterconsoledata\BraraTor Daldarix\TransferQueue\exports"
            Cmd = "DOCSHEETS|C:\daldarix\masterconsoledata\VALMEMEX Daldarix\Temp\IISGEN.JFL|C:\daldarix\masterconsoledata\VALMEMEX Daldarix\TransferQueue\exports"
            Cmd = "DOCSHEETS|C:\daldarix\MasterConsoleData\BraraTor Daldarix\Temp\IISGEN.JFL|C:\daldarix\MasterConsoleData\BraraTor Daldarix\TransferQueue\exports"

            Cmd = "DOCSHEETS|C:\daldarix\masterconsoledata\VALMEMEX Daldarix\Temp\IISGEN.JFL|C:\daldarix\masterconsoledata\VALMEMEX Daldarix\TransferQueue\exports"


            Cmd = "DOCSHEETS|C:\daldarix\masterconsoledata\VALMEMEX Daldarix\Temp\IISGEN.JFL|C:\daldarix\masterconsoledata\VALMEMEX Daldarix\TransferQueue\exports"
            Cmd = "DOCSHEETS|C:\daldarix\masterconsoledata\ObsaTix Daldarix\Temp\IISGEN.JFL|C:\daldarix\masterconsoledata\ObsaTix Daldarix\TransferQueue\exports"

            Cmd = "DOCSHEETS|C:\daldarix\MasterConsoleData\PriviTor DaldaRix\Temp\IISGEN.JFL|C:\daldarix\MasterConsoleData\PriviTor DaldaRix\TransferQueue\exports"
        End If

        ' Shows the command being run on the form.
        txtCommand.Text = Cmd
        ' A START entry is recorded with the full command. The matching END entry is written only
        ' when a verb below is recognised.
        pelritoUtils.RecordPID("START", Cmd)

        'execute here
        pelritoUtils.pauseForMilliSecs(2000)
        ' Any branch that runs sets this flag. An unrecognised verb leaves it False, so the form
        ' stays open.
        Dim exit_app As Boolean = False

        ' Each verb is tested with its own If rather than ElseIf, and none of the verbs is a
        ' prefix of another, so exactly one branch can match. Fields 1 and 2 of the pipe-separated
        ' string are the source JFL and the destination.
        If Cmd.StartsWith("DOCSHEETS") Then
            Dim converter As New clsJFLtoIceDOCX

            Dim jflfilename As String
            Dim docxfilename As String
            jflfilename = pelritoUtils.getCSVField(1, Cmd, "|")
            docxfilename = pelritoUtils.getCSVField(2, Cmd, "|")
            ' A destination with no dot anywhere in it is treated as a folder and given a file
            ' name from the JFL's base name. For example, "...\TransferQueue\exports" with
            ' "...\Temp\IISGEN.JFL" gives "...\TransferQueue\exports\IISGEN.docx". A dot in any
            ' folder name makes the whole value count as a file path.
            If docxfilename.Contains(".") = False Then
                docxfilename = docxfilename & "\" & System.IO.Path.GetFileNameWithoutExtension(jflfilename) & ".docx"
            End If

            ' exit_app is set whatever the converter returns, so the process ends after success
            ' and failure alike.
            Dim result As Boolean = converter.ConvertJFLtoDOCX(jflfilename, docxfilename)
            exit_app = True
        End If

        ' Parses fields exactly as DOCSHEETS does, including the folder-to-file rule, but merges a
        ' list of documents through MergeDocList instead of converting.
        If Cmd.StartsWith("COMPILEDOCX") Then
            Dim converter As New clsJFLtoIceDOCX
            Dim jflfilename As String
            Dim docxfilename As String
            jflfilename = pelritoUtils.getCSVField(1, Cmd, "|")
            docxfilename = pelritoUtils.getCSVField(2, Cmd, "|")
            If docxfilename.Contains(".") = False Then
                docxfilename = docxfilename & "\" & System.IO.Path.GetFileNameWithoutExtension(jflfilename) & ".docx"
            End If

            Dim result As Boolean = converter.MergeDocList(jflfilename, docxfilename)
            exit_app = True
        End If

        ' Takes a single path, the DOCX to create, and derives the JSON definition from it.
        If Cmd.StartsWith("CREATEDOC") Then
            Dim converter As New clsJFLtoIceDOCX
            Dim docxfilename As String
            Dim jsonfilename As String
            docxfilename = pelritoUtils.getCSVField(1, Cmd, "|")
            ' The .jsn is looked for two directory levels above the DOCX, with the same base name.
            ' For example, "...\Forms\Templates\POI.docx" gives "...\Forms\POI.jsn", matching the
            ' Forms and Forms\Templates layout used by Button3.
            jsonfilename = System.IO.Path.GetDirectoryName(System.IO.Path.GetDirectoryName(docxfilename)) & "\" & System.IO.Path.GetFileNameWithoutExtension(docxfilename) & ".jsn"

            ' Passes False as the third argument, where Button3 passes True.
            Dim result As Boolean = converter.GenerateDOCX(jsonfilename, docxfilename, False)
            exit_app = True
        End If

        If Cmd.StartsWith("DOCXTOPDF") Then
            'DOCXTOPDF|C:\daldarix\reportapp\Reports\Shift Report-v2.DOCX|C:\daldarix\reportapp\Reports\Shift Report-v2.pdf
            Dim fld1 As String      'source docx
            Dim fld2 As String      'dest pdf folder
            fld1 = pelritoUtils.getCSVField(1, Cmd, "|")
            fld2 = pelritoUtils.getCSVField(2, Cmd, "|")
            ' Only the destination's folder is kept, so "...\Reports\Shift Report-v2.pdf" becomes
            ' "...\Reports". The PDF file name in the command is never passed to ConvertToPdf.
            fld2 = System.IO.Path.GetDirectoryName(fld2)

            Dim converter As New clsJFLtoIceDOCX
            converter.ConvertToPdf(fld1, fld2)
            exit_app = True
        End If

        If Cmd.StartsWith("PDFTOPNG") Then
            'PDFTOPNG|C:\Webdownloads\ImageMagick\samples\FloorPlan.PDF|C:\Webdownloads\ImageMagick\samples\FloorPlan.PNG
            Dim fld1 As String      'source pdf
            Dim fld2 As String      'dest png
            fld1 = pelritoUtils.getCSVField(1, Cmd, "|")
            ' Unlike DOCXTOPDF, both full paths are passed on unchanged.
            fld2 = pelritoUtils.getCSVField(2, Cmd, "|")

            Dim converter As New clsJFLtoIceDOCX
            converter.ConvertToPdf2(fld1, fld2)
            exit_app = True
        End If

        ' End stops the process at once without running the normal form-closing sequence, which is
        ' why the END entry is recorded just before it.
        If exit_app Then
            pelritoUtils.RecordPID("END", "")
            End
        End If
    End Sub

    ''' <summary>
    ''' Starting the timer here lets Load finish before the command is processed on the first tick.
    ''' </summary>
    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        TimerStart.Enabled = True
    End Sub
End Class
