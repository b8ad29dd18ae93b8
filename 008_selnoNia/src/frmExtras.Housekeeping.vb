' Batch maintenance tools for a folder tree of per-company data, each started from a link label
' that prompts with InputBox and hands the answers to a worker routine. The routines copy missing
' files into company folders, rewrite connection files with a backup, mirror a tree while leaving
' out excluded folders and extensions, and thin a JSON-lines point file to keep only the network
' lines that end near the sampled points. Others move archive-type files to a second root and
' delete some file types, rebuild coordinate pairs in .dac files, copy listed workbooks, and
' rewrite one field across every line of a JSON-lines file. The only form state they share is the
' text of LinkLabel63 and LinkLabel65, which is used as a progress display while the loops run on
' the UI thread.
Imports fenveNia.CoordTransformSupport
Imports System.IO
Imports System.Linq
Imports Ionic.Zip

Imports fenveNia
Imports pelritoOLE
Imports pelritoFTP
Imports System.Data.SqlClient
Imports pelritoMaths.CalcMethods
Imports pelritoMaths
Imports pelrito.pelritoPostGIS
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json

Partial Public Class frmExtras
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Copies each top-level file of sSource into sFolder only when no file of the same name is
    ''' already there, so existing targets are never overwritten and running it again copies nothing
    ''' new; subfolders of sSource are not descended.
    ''' </summary>
    Private Sub InstallMissingFiles(sSource As String, sFolder As String)
        Dim aFiles() As String = Directory.GetFiles(sSource)

        For Each sImgFilePath In aFiles
            Dim sTarget As String = sFolder & "\" & Path.GetFileName(sImgFilePath)

            If Not (File.Exists(sTarget)) Then
                pelritoUtils.CopyFile(sImgFilePath, sTarget)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Visits only the immediate subfolders of sRoot, optionally narrowed to a named subfolder
    ''' inside each, and fills each one from sSource unless it is skipped. For example, with root
    ''' C:\x, company folder C:\x\Co, subfolder Charts and check file K.TXT, the test is for
    ''' C:\x\Co\Charts\K.TXT.
    ''' </summary>
    Private Sub InstallMissingFilesEverywhere(sSource As String, sRoot As String, sSubFolder As String, sDoubleCheckFile As String)
        Dim aDirs() As String = Directory.GetDirectories(sRoot)

        For Each sDestination In aDirs


            Dim bSkip As Boolean = False
            ' The subfolder is appended before the check below, so the confirmation file must sit
            ' inside the subfolder, not in the company folder itself.
            If (sSubFolder <> "") Then
                sDestination = sDestination & "\" & sSubFolder
            End If

            If (sDoubleCheckFile <> "") Then
                Dim sCHK As String = ""
                sCHK = sDestination & "\" & sDoubleCheckFile


                If Not (File.Exists(sCHK)) Then
                    bSkip = True
                End If
            End If

            ' The test covers the whole path, root included, in any letter case, so a root whose
            ' own path contains "template" causes every folder to be skipped.
            If (sDestination.ToLower.Contains("template")) Then
                bSkip = True
            End If

            If Not (bSkip) Then
                InstallMissingFiles(sSource, sDestination)
            End If

        Next


        ' One message is shown after all folders are processed, not one per folder.
        MessageBox.Show("done")
    End Sub
    ''' <summary>
    ''' All four prompts are shown before any answer is tested; only an empty source or root aborts,
    ''' while an empty confirmation file or subfolder turns off that check or that narrowing.
    ''' InputBox returns an empty string on Cancel, so Cancel on those prompts has the same effect.
    ''' </summary>
    Private Sub LinkLabel61_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabel61.LinkClicked


        Dim sSource = InputBox("Enter Source Path", , "C:\rubbish\MockStructure\Company Template\Charts")
        Dim sTargetRoot = InputBox("Enter Portal Config Root", , "C:\rubbish\MockStructure")
        Dim sConfirm = InputBox("Confirmation File", , "K-Config.TXT")
        Dim sSubFolder = InputBox("Update Subfolder", , "")
        If (sSource = "") Then Exit Sub
        If (sTargetRoot = "") Then Exit Sub

        InstallMissingFilesEverywhere(sSource, sTargetRoot, sSubFolder, sConfirm)


    End Sub

    ''' <summary>
    ''' An empty old-connection match replaces the connection file of every company folder that has
    ''' one. A missing root makes the count -1, which the message shows as is.
    ''' </summary>
    Private Sub LinkLabel62_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabel62.LinkClicked
        Dim sRoot = InputBox("Enter Master Config Root", , "C:\DaldaRix\masterconsoledata")
        Dim sOldConnection = InputBox("Enter Old Connection Match", , "masterconsoleapp")
        Dim sNewConnection = InputBox("New Connection String", , "pgserver.example;5432;kportal;dbadmin@pgserver;YOUR_PASSWORD;1")
        If (sRoot = "") Then Exit Sub
        If (sNewConnection = "") Then Exit Sub

        Dim iCount As Integer = UpdateAllConnectionStrings(sRoot, sOldConnection, sNewConnection)
        MessageBox.Show("Done (" & iCount.ToString & "Updates)")
    End Sub

    ''' <summary>
    ''' Returns "" when the folder is missing or nothing matches. A file with the fixed priority
    ''' name wins over the wildcard; otherwise the first entry from Directory.GetFiles is taken, and
    ''' .NET does not guarantee the order of those entries.
    ''' </summary>
    Private Function getFirstFileMatch(sFolder As String, sWild As String) As String
        If Not (Directory.Exists(sFolder)) Then Return ""
        Dim sPriority = sFolder & "\" & "KportalHostedPostGIS.postgisconnection"
        If (File.Exists(sPriority)) Then Return sPriority

        Dim aFiles() As String = Directory.GetFiles(sFolder, sWild)
        If (aFiles.Length = 0) Then Return ""

        Return aFiles(0)
    End Function
    ''' <summary>
    ''' Returns True only when a connection file was found, passed the optional substring test and
    ''' was rewritten. The test uses String.Contains, which is case-sensitive.
    ''' </summary>
    Private Function UpdateSinglePortalCompany(sPortalCompanyFolder As String, sOldConnectionMatch As String, sNewConnectionString As String) As Boolean
        Dim sTheConnectionFile = getFirstFileMatch(sPortalCompanyFolder, "*.postgisconnection")
        If (sTheConnectionFile = "") Then Return False

        Dim sContents = pelritoUtils.ReadCompleteFile(sTheConnectionFile)
        If Not (sOldConnectionMatch = "") Then
            If Not (sContents.Contains(sOldConnectionMatch)) Then Return False
        End If

        ' The backup name comes from swapping the extension for .bakPG and passing it through
        ' MkUnique. The copy is made before the write so the earlier contents survive the
        ' overwrite.
        Dim sBakFile = pelritoUtils.MkUnique(Path.ChangeExtension(sTheConnectionFile, ".bakPG"))
        pelritoUtils.CopyFile(sTheConnectionFile, sBakFile)
        ' The whole file is replaced by the new string; nothing of the old contents is kept.
        pelritoUtils.WriteCompleteFile(sTheConnectionFile, sNewConnectionString)
        Return True
    End Function
    ''' <summary>
    ''' Returns -1 when the root is missing, so callers can tell that apart from 0, which means
    ''' folders were checked and none updated. Only immediate subfolders of the root are treated as
    ''' company folders.
    ''' </summary>
    Private Function UpdateAllConnectionStrings(sRoot As String, sOldConnectionMatch As String, sNewConnectionString As String) As Integer
        Dim iCount As Integer = 0
        If Not (Directory.Exists(sRoot)) Then Return -1
        Dim aDirs() As String = Directory.GetDirectories(sRoot)
        For Each sG In aDirs
            If (UpdateSinglePortalCompany(sG, sOldConnectionMatch, sNewConnectionString)) Then iCount += 1
        Next
        Return iCount
    End Function

    ''' <summary>
    ''' Recursively mirrors sSourceFolder into the matching place under sTargetRoot and returns how
    ''' many files were copied. Folder tests run on a lower-cased path with forward slashes turned
    ''' into backslashes. They are substring tests, so "\temp" also matches a folder such as
    ''' "\templates", "imagelibrary" matches at any position, and a source root whose own path
    ''' matches one of them returns 0 at once.
    ''' </summary>
    Private Function TransferAllFiles(sSourceFolder As String, sSourceRoot As String, sTargetRoot As String, sCopyMode As String) As Integer
        Dim iTransferCount As Integer = 0
        Dim sTestFolder As String = sSourceFolder.ToLower.Replace("/", "\")
        If sTestFolder.Contains("\archived") Then Return 0
        If sTestFolder.Contains("\archives") Then Return 0
        If sTestFolder.Contains("\pushed") Then Return 0
        If sTestFolder.Contains("\stageingarea") Then Return 0
        If sTestFolder.Contains("\temp") Then Return 0
        If sTestFolder.Contains("imagelibrary") Then Return 0
        If sTestFolder.Contains("\processed") Then Return 0
        If sTestFolder.Contains("\k-uploads") Then Return 0

        If (sCopyMode = "Phase1") Then
        End If

        ' Subfolders are handled before the files of this folder, and their counts are added in.
        ' The progress label changes only for first-level subfolders, because only there does the
        ' current folder equal the root; Refresh repaints it, since the loop holds the UI thread.
        Dim aSubDirs() As String = Directory.GetDirectories(sSourceFolder)
        For Each sGD In aSubDirs
            iTransferCount += TransferAllFiles(sGD, sSourceRoot, sTargetRoot, sCopyMode)
            If (sSourceFolder = sSourceRoot) Then
                LinkLabel63.Text = "Processed " & sGD
                LinkLabel63.Refresh()
            End If
        Next

        Dim aFiles() As String = Directory.GetFiles(sSourceFolder)
        For Each sFile In aFiles


            Dim bSkip As Boolean = False
            ' Replace substitutes every occurrence of the root text, case-sensitively. This maps
            ' the path because each file path here begins with the exact root string it was listed
            ' from.
            Dim sTargetFile = sFile.Replace(sSourceRoot, sTargetRoot)

            ' Extensions are compared upper-cased, so .err, .log, .call and .jpg files in any
            ' letter case are never copied.
            If (Path.GetExtension(sFile).ToUpper = ".ERR") Then
                bSkip = True
            End If

            If (Path.GetExtension(sFile).ToUpper = ".LOG") Then
                bSkip = True
            End If

            If (Path.GetExtension(sFile).ToUpper = ".CALL") Then
                bSkip = True
            End If

            If (Path.GetExtension(sFile).ToUpper = ".JPG") Then
                bSkip = True
            End If

            ' In Phase1 mode only, Word and Excel files that sit under an \exports\ folder at any
            ' depth are also left out.
            If (sCopyMode = "Phase1") Then
                If (Path.GetExtension(sFile).ToUpper = ".DOCX") And (sFile.ToLower.Replace("/", "\").Contains("\exports\")) Then
                    bSkip = True
                End If

                If (Path.GetExtension(sFile).ToUpper = ".XLSX") And (sFile.ToLower.Replace("/", "\").Contains("\exports\")) Then
                    bSkip = True
                End If
            End If

            If Not (bSkip) Then
                ' Existing target files are never overwritten, so a rerun copies only files that
                ' are new since the last pass, and the count covers only copies actually made.
                ' CreateDirectory does nothing when the folder already exists.
                If Not (File.Exists(sTargetFile)) Then
                    Directory.CreateDirectory(Path.GetDirectoryName(sTargetFile))

                    pelritoUtils.CopyFile(sFile, sTargetFile)
                    iTransferCount += 1
                End If
            End If
        Next

        Return iTransferCount
    End Function
    Private Sub LinkLabel63_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabel63.LinkClicked


        Dim sSourceRoot = InputBox("Enter Source", , "C:\DaldaRix\masterconsoledata")
        Dim sTargetRoot = InputBox("Enter Target", , "C:\DaldaRixNew\masterconsoledata")
        Dim sCopyMode = InputBox("Enter Copy Mode", , "Phase1")
        If (sSourceRoot = "") Then Exit Sub
        If (sTargetRoot = "") Then Exit Sub
        ' The source root is passed twice: once as the folder to start from and once as the prefix
        ' that the recursion replaces with the target root.
        Dim iCount As Integer = TransferAllFiles(sSourceRoot, sSourceRoot, sTargetRoot, sCopyMode)
        MessageBox.Show("Done (" & iCount.ToString & "Updates)")
    End Sub


    Private Sub SampleMXData(sSourceMX As String, sSampledMX As String)
        Dim sr As New StreamReader(sSourceMX)
        Dim sw As New StreamWriter(sSampledMX)
        Dim iSampleCount As Integer = 99999
        Dim iTotalCount As Integer = 0
        While (True)
            Dim sMXData As String = sr.ReadLine
            If (sMXData Is Nothing) Then Exit While
            iSampleCount += 1
            If (iSampleCount > 20) Then
                sw.WriteLine(sMXData)
                iSampleCount = 0
                iTotalCount += 1
            End If
        End While


        sr.Close()
        sw.Close()
    End Sub

    ''' <summary>
    ''' Returns the first endpoint-to-point distance found below 500 rather than scanning for the
    ''' smallest. If none is below 500, it returns the last distance computed, from the line's last
    ''' point to the last sample point, which is at least 500. Lines without _GEOM or without parsed
    ''' points return 99999, which is above the caller's 500 cut-off, so such lines are dropped.
    ''' </summary>
    Private Function getMinDistToMxPoint(sNetworkLine As String, dMXPts As List(Of pelritoMaths.dPT3d)) As Double
        Dim dRet As Double
        Dim sWKT As String = pelritoUtils.ExtractJSONfield("_GEOM", sNetworkLine)
        If (sWKT = "") Then Return 99999
        Dim aNetworkPts As New List(Of pelritoMaths.dPT3d)
        pelritoMaths.WKTtoPTS(sWKT, aNetworkPts)
        If (aNetworkPts.Count = 0) Then Return 99999


        ' Only the two ends of the line are compared, never its interior vertices.
        Dim dFirstNetwork As pelritoMaths.dPT3d = aNetworkPts.First
        Dim dLastNetwork As pelritoMaths.dPT3d = aNetworkPts.Last

        For Each dPT In dMXPts
            ' Only X and Y go into the distance, so height differences are ignored, and 500 is in
            ' whatever units the WKT coordinates use.
            dRet = GetDist(dFirstNetwork.X, dFirstNetwork.Y, dPT.X, dPT.Y)
            If (dRet < 500) Then
                Return dRet
            End If

            dRet = GetDist(dLastNetwork.X, dLastNetwork.Y, dPT.X, dPT.Y)
            If (dRet < 500) Then
                Return dRet
            End If
        Next

        Return dRet
    End Function

    ''' <summary>
    ''' Loads both files whole, turns the _GEOM WKT of each sample line into a point, skipping lines
    ''' without geometry, and writes unchanged every network line whose endpoint lies within 500 of
    ''' some sample point. Returns the number kept and shows it against the total line count.
    ''' </summary>
    Private Function StripNetworkToMXDots(sSourceNetwork As String, sSampledMX As String, sTarget As String) As Integer
        Dim iRet As Integer = 0
        Dim aNet() As String = File.ReadAllLines(sSourceNetwork)
        Dim aMX() As String = File.ReadAllLines(sSampledMX)

        Dim dMXPts = New List(Of pelritoMaths.dPT3d)
        For Each sMx In aMX
            Dim sWKT As String = pelritoUtils.ExtractJSONfield("_GEOM", sMx)
            If Not (sWKT = "") Then
                Dim dPT As New pelritoMaths.dPT3d(sWKT)
                dMXPts.Add(dPT)
            End If
        Next

        Dim sw As New StreamWriter(sTarget)

        For Each sLine In aNet
            Dim dDist As Double = getMinDistToMxPoint(sLine, dMXPts)
            If (dDist < 500) Then


                sw.WriteLine(sLine)
                iRet += 1
            End If

        Next
        sw.Close()

        MessageBox.Show("Stripped " & iRet & "/" & aNet.Count)
        Return iRet
    End Function
    ''' <summary>
    ''' The thinned sample is written as SampledMX.JFL beside the source sample file, replacing any
    ''' earlier one, and must exist before the strip step, which reads it back.
    ''' </summary>
    Private Sub LinkLabel64_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabel64.LinkClicked

        Dim sSourceNetwork = InputBox("Enter Source Networ", , "C:\DaldaRix\masterconsoledata\HE-National Daldarix\ReferenceNetwork\HEnetwork.jfl")
        Dim sSourceMX = InputBox("Enter Source Networ", , "C:\DaldaRix\masterconsoledata\mxDots DaldaRix\Temp\MXTrial.JFL")
        Dim sTarget = InputBox("Enter Target", , "C:\DaldaRix\masterconsoledata\HE-National Daldarix\ReferenceNetwork\HEnetworkClipped.jfl")
        If (sSourceNetwork = "") Then Exit Sub
        If (sSourceMX = "") Then Exit Sub
        If (sTarget = "") Then Exit Sub

        Dim sSampledMX As String = Path.GetDirectoryName(sSourceMX) & "\SampledMX.JFL"
        SampleMXData(sSourceMX, sSampledMX)
        StripNetworkToMXDots(sSourceNetwork, sSampledMX, sTarget)

    End Sub

    ''' <summary>
    ''' Lists every file under root\folder at any depth and sorts each by substring tests on its
    ''' lower-cased path. .call files under a digitiser path and any path containing ".err" are
    ''' deleted outright. Archive, cache, transfer-queue and image-library files are moved by
    ''' copying them to the same relative path under sTargetRoot, then deleting the original only
    ''' when the copy reports success. Everything else stays. The outright-delete case wins when
    ''' both apply.
    ''' </summary>
    Private Function ArchiveSingleCompanyMasterConsoleFiles(sFolderName As String, sSourceRoot As String, sTargetRoot As String, ByRef dTotMoveSize As Double) As Integer
        Dim sPath As String = sSourceRoot & "\" & sFolderName
        Dim aFiles() As String = Directory.GetFiles(sPath, "*.*", SearchOption.AllDirectories)

        Dim iDelCount As Integer = 0
        pelritoUtils.logtofile("MC CLEANSE " & sFolderName & " StartCount " & aFiles.Length)

        Dim dBackupSize As Double = 0
        For Each sFName In aFiles
            Dim bSkipCopyAsFolderRemove As Boolean = False
            Dim bSkipOutright As Boolean = False

            Dim sLC As String = sFName.ToLower.Replace("/", "\")
            If (sLC.Contains("archived")) Then
                bSkipCopyAsFolderRemove = True
            End If

            If (sLC.Contains("archives")) Then
                bSkipCopyAsFolderRemove = True
            End If


            If (sLC.Contains("cache\completed")) Then
                bSkipCopyAsFolderRemove = True
            End If

            If (sLC.Contains("cache\inprogress")) Then
                bSkipCopyAsFolderRemove = True
            End If


            If (sLC.Contains("transferqueue\sent")) Then
                bSkipCopyAsFolderRemove = True
            End If

            If (sLC.Contains("transferqueue\failed")) Then
                bSkipCopyAsFolderRemove = True
            End If

            If (sLC.Contains("transferqueue\httpsent")) Then
                bSkipCopyAsFolderRemove = True
            End If

            If (sLC.Contains("imagelibrary") And (sLC.Contains(".jpg"))) Then
                bSkipCopyAsFolderRemove = True
            End If
            If (sLC.Contains("imagelibrary") And (sLC.Contains(".png"))) Then
                bSkipCopyAsFolderRemove = True
            End If

            If (sLC.Contains("digitiser") And (sLC.Contains(".call"))) Then
                bSkipOutright = True
            End If

            If (sLC.Contains(".err")) Then
                bSkipOutright = True
            End If

            If (bSkipOutright) Then
                pelritoUtils.DeleteFile(sFName)
                iDelCount += 1
            Else
                If (bSkipCopyAsFolderRemove) Then
                    ' The relative part starts at the separator after the root. For example, root
                    ' C:\A and file C:\A\Co\x.txt give \Co\x.txt, which is appended to the target
                    ' root after a further backslash.
                    Dim sTargetCopy As String = sTargetRoot & "\" & sFName.Substring(sSourceRoot.Length)
                    If (pelritoUtils.CopyFile(sFName, sTargetCopy)) Then
                        pelritoUtils.DeleteFile(sFName)
                        iDelCount += 1
                        ' Bytes are divided by 1000 per file here and by 1000 again once at the
                        ' end, so the ByRef total grows in millions of bytes. For example, a
                        ' 2,500,000-byte file adds 2500 here and 2.5 to the total.
                        dBackupSize += (pelritoUtils.GetFileLength(sTargetCopy) / 1000.0)
                    End If
                End If
            End If
        Next
        dTotMoveSize += ((dBackupSize / 1000.0))
        pelritoUtils.logtofile("MC CLEANSED " & sFolderName & " Removed " & iDelCount)

        ' The warning is logged when more than 1000 files remain after this pass, counted as the
        ' starting file count minus the files removed.
        If ((aFiles.Length - iDelCount) > 1000) Then
            pelritoUtils.logtofile("MC VOL WARNING " & sFolderName)
        End If

        Return iDelCount
    End Function
    ''' <summary>
    ''' Same walk as the master-console routine with different rules. Paths containing
    ''' "notifications" are deleted outright. Paths containing "archived", "archives" or "k-uploads"
    ''' are copied to the same relative path under sTargetRoot and deleted only when the copy
    ''' reports success. The size goes straight into the ByRef total in millions of bytes per file.
    ''' </summary>
    Private Function ArchiveSingleCompanyWebDataFiles(sFolderName As String, sSourceRoot As String, sTargetRoot As String, ByRef dTotMoveSize As Double) As Integer
        Dim sPath As String = sSourceRoot & "\" & sFolderName
        Dim aFiles() As String = Directory.GetFiles(sPath, "*.*", SearchOption.AllDirectories)

        Dim iDelCount As Integer = 0
        pelritoUtils.logtofile("CLEANSE " & sFolderName & " StartCount " & aFiles.Length)

        For Each sFName In aFiles
            Dim bSkipCopy As Boolean = False
            Dim bSkipDelete As Boolean = False

            If (sFName.ToLower.Contains("archived")) Then
                bSkipCopy = True
            End If


            If (sFName.ToLower.Contains("archives")) Then
                bSkipCopy = True
            End If

            If (sFName.ToLower.Contains("k-uploads")) Then
                bSkipCopy = True
            End If

            If (sFName.ToLower.Contains("notifications")) Then
                bSkipDelete = True
            End If

            If (bSkipDelete) Then
                pelritoUtils.DeleteFile(sFName)
                iDelCount += 1
            Else
                If (bSkipCopy) Then
                    Dim sTargetCopy As String = sTargetRoot & "\" & sFName.Substring(sSourceRoot.Length)
                    If (pelritoUtils.CopyFile(sFName, sTargetCopy)) Then
                        pelritoUtils.DeleteFile(sFName)
                        iDelCount += 1
                        dTotMoveSize += pelritoUtils.GetFileLength(sTargetCopy) / 1000.0 / 1000.0
                    End If
                End If
            End If
        Next


        pelritoUtils.logtofile("CLEANSED " & sFolderName & " Removed " & iDelCount)

        If ((aFiles.Length - iDelCount) > 1000) Then
            pelritoUtils.logtofile("VOL WARNING " & sFolderName)
        End If

        Return iDelCount
    End Function

    ''' <summary>
    ''' Runs one of the two per-company routines over each immediate subfolder of sSourceRoot and
    ''' sums their removal counts, carrying dTotMoveSize through ByRef so the size covers all
    ''' companies. Modes other than 1 and 2 touch nothing and return 0. The label shows the
    ''' zero-based index before each folder, so the first reads "0/12 Processing" when there are 12
    ''' folders.
    ''' </summary>
    Private Function ArchiveArchiveFiles(iMode As Integer, sSourceRoot As String, sTargetRoot As String, ByRef dTotMoveSize As Double) As Integer
        Dim aDirs() As String = Directory.GetDirectories(sSourceRoot)

        Dim i As Integer = 0
        Dim iRet As Integer
        For Each sPath In aDirs
            If (iMode = 1) Then ' Clean Web Data
                Dim sFolder As String = Path.GetFileName(sPath)
                LinkLabel65.Text = i & "/" & aDirs.Length & " Processing"
                LinkLabel65.Refresh()
                iRet += ArchiveSingleCompanyWebDataFiles(sFolder, sSourceRoot, sTargetRoot, dTotMoveSize)
            ElseIf (iMode = 2) Then ' Clean RalmeTo Files
                Dim sFolder As String = Path.GetFileName(sPath)
                LinkLabel65.Text = i & "/" & aDirs.Length & " Processing"
                LinkLabel65.Refresh()
                iRet += ArchiveSingleCompanyMasterConsoleFiles(sFolder, sSourceRoot, sTargetRoot, dTotMoveSize)
            End If
            i += 1
        Next
        Return iRet
    End Function

    Private Sub LinkLabel65_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabel65.LinkClicked

        Dim sSource = InputBox("Enter Source", , "C:\DaldaRix\Docs\WebData")
        Dim sTargetRoot = InputBox("Enter Target", , "C:\ddrv\DaldaRix\Docs\WebData")
        If (sSource = "") Then Exit Sub
        If (sTargetRoot = "") Then Exit Sub

        Dim dSize As Double = 0
        ' dSize is shown as the accumulated total in millions of bytes.
        Dim iCount As Integer = ArchiveArchiveFiles(1, sSource, sTargetRoot, dSize)
        MessageBox.Show("Total Clean:" & iCount & " BackupSize:" & dSize)
    End Sub

    Private Sub LinkLabel66_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabel66.LinkClicked

        Dim sSource = InputBox("Enter Source", , "C:\DaldaRix\MasterConsoleData")
        Dim sTargetRoot = InputBox("Enter Target", , "C:\ddrv\DaldaRix\MasterConsoleData")
        If (sSource = "") Then Exit Sub
        If (sTargetRoot = "") Then Exit Sub

        Dim dSize As Double = 0
        Dim iCount As Integer = ArchiveArchiveFiles(2, sSource, sTargetRoot, dSize)
        MessageBox.Show("Total Clean:" & iCount & " BackupSize:" & dSize)
    End Sub

    ''' <summary>
    ''' Takes the text from the first "Lat" key up to the character before the "EastNorth" key,
    ''' which must come later in the file, as the coordinate pair. For example,
    ''' "Lat":1.5,"Lng":-2.0,"EastNorth" gives the slice "Lat":1.5,"Lng":-2.0. When the value of the
    ''' second field lies strictly between -80 and -29, the file is left alone. Otherwise the pair
    ''' is rebuilt from the stored attribute values and written to sNewDac, and the source file is
    ''' left unchanged.
    ''' </summary>
    Private Function FixSingleDAC(sDAC As String, sNewDac As String) As Boolean
        Dim sCtrol As String = File.ReadAllText(sDAC)
        Dim iFirstLatIdx As Integer = sCtrol.IndexOf("""Lat""")
        If (iFirstLatIdx < 0) Then Return False

        Dim iPastGeom As Integer = sCtrol.IndexOf("""EastNorth""")
        If (iPastGeom < 0) Then Return False
        ' Stepping back one character drops the separator that comes just before "EastNorth", so
        ' the slice ends at the second value.
        iPastGeom -= 1

        Dim sPts As String = sCtrol.Substring(iFirstLatIdx, iPastGeom - iFirstLatIdx)
        Dim sPt0 As String = pelritoUtils.getCSVField(0, sPts, ",")
        Dim sPt1 As String = pelritoUtils.getCSVField(1, sPts, ",")
        Dim x As String = pelritoUtils.getCSVField(1, sPt0, ":")
        Dim y As String = pelritoUtils.getCSVField(1, sPt1, ":")
        If (pelritoUtils.ToDouble(y) < -29 And (pelritoUtils.ToDouble(y) > -80)) Then
            Return False
        End If

        ' %22 is the URL encoding of a double quote; it is decoded before the lookups so that
        ' encoded attribute keys match as well.
        sCtrol = sCtrol.Replace("%22", """")
        ' The Orig fields are preferred, with Latitude and Longitude used only when an Orig field
        ' is empty; if either value is still empty, nothing is written.
        Dim sLat As String = pelritoUtils.ExtractJSONfield("""OrigLATITUDE""", sCtrol)
        Dim sLng As String = pelritoUtils.ExtractJSONfield("""OrigLONGITUDE""", sCtrol)
        If (sLat = "") Then
            sLat = pelritoUtils.ExtractJSONfield("""Latitude""", sCtrol)
        End If
        If (sLng = "") Then
            sLng = pelritoUtils.ExtractJSONfield("""Longitude""", sCtrol)
        End If

        If (sLat = "") Or (sLng = "") Then
            Return False
        End If

        Dim sNewLatLng As String = """Lat"":" & sLat & ",""Lng"":" & sLng
        ' Replace swaps every occurrence of the slice text in the decoded contents, not just the
        ' first.
        sCtrol = sCtrol.Replace(sPts, sNewLatLng)

        pelritoUtils.WriteCompleteFile(sNewDac, sCtrol)
        Return True
    End Function
    ''' <summary>
    ''' Finds .dac files at any depth but writes each fixed copy directly into sTargetRoot by file
    ''' name only, so same-named files from different subfolders land on the same target path.
    ''' Returns the number of files written.
    ''' </summary>
    Private Function FixLatLngsFromAttribs(sSourceRoot As String, sTargetRoot As String) As Integer
        Dim iCount As Integer

        Dim aFiles() As String = Directory.GetFiles(sSourceRoot, "*.dac", SearchOption.AllDirectories)
        For Each sDAC In aFiles
            Dim sNewDac = sTargetRoot & "\" & Path.GetFileName(sDAC)

            If (FixSingleDAC(sDAC, sNewDac)) Then
                iCount += 1
            End If
        Next

        Return iCount
    End Function

    Private Sub LinkLabel67_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabel67.LinkClicked
        Dim sSource = InputBox("Enter Source", , "C:\rubbish\fenrorel\badDAC\dac")
        Dim sTargetRoot = InputBox("Enter Target", , "C:\rubbish\fenrorel\badDAC\redig")
        If (sSource = "") Then Exit Sub
        If (sTargetRoot = "") Then Exit Sub

        Dim iCount As Integer = FixLatLngsFromAttribs(sSource, sTargetRoot)
        MessageBox.Show(iCount & " fixed")

    End Sub


    ''' <summary>
    ''' Creates the target folder, then takes the second tab-separated field of each line, with
    ''' surrounding double quotes trimmed, as a workbook base name. It copies archive\name.xlsx when
    ''' that file exists and counts only the files found.
    ''' </summary>
    Private Function DownloadComapnyReports(sCompany As String, sSourceData As String, sArchiveFolder As String, sTargetFolder As String) As Integer
        Directory.CreateDirectory(sTargetFolder)


        Dim aData() As String = File.ReadAllLines(sSourceData)

        Dim iCount As Integer
        For Each sRow In aData
            Dim sFR As String = pelritoUtils.getCSVField(1, sRow, vbTab).Trim(""""c)
            Dim sFrom As String = sArchiveFolder & "\" & sFR & ".xlsx"
            Dim sTarget As String = sTargetFolder & "\" & sFR & ".xlsx"

            If (File.Exists(sFrom)) Then
                pelritoUtils.CopyFile(sFrom, sTarget)
                iCount += 1
            End If
        Next

        Return iCount
    End Function
    Private Sub LinkLabel68_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabel68.LinkClicked


        Dim sCompany = InputBox("Enter Company", , "RalneNor")
        Dim sSource = InputBox("Enter Source", , "C:\rubbish\RalneNor\Dump\WelvotraList.txt")
        Dim sTargetFolder = InputBox("Enter Target", , "C:\rubbish\RalneNor\Dump\WelvotraForms")
        ' This fourth prompt supplies the archive folder that the workbooks are copied from.
        Dim sArchive = InputBox("Enter Target", , "G:\DaldaRix\MasterConsoleData\RalneNor DaldaRix\TransferQueue\exports")
        If (sSource = "") Then Exit Sub
        If (sTargetFolder = "") Then Exit Sub

        Dim iCount As Integer = DownloadComapnyReports(sCompany, sSource, sArchive, sTargetFolder)
        MessageBox.Show(iCount & " fixed")

    End Sub

    ''' <summary>
    ''' Applies the transform named by sFunction to every line of a JSON-lines file and writes the
    ''' result back to the same path. All lines are read into memory before the StreamWriter opens
    ''' the file, because opening it truncates it. Unknown function names rewrite the lines
    ''' unchanged, and the result is always True.
    ''' </summary>
    Private Function UpdateJFLbyFunction(sFunction As String, sJFL As String, sArgs As String) As Boolean
        Dim aLines() As String = File.ReadAllLines(sJFL)

        Dim sw As New StreamWriter(sJFL)

        Dim iFOID As Integer = 0
        For Each ln In aLines
            Dim sFOID As String = pelritoUtils.ExtractJSONfield("_FOID", ln)

            ' The class is replaced only on lines that already carry a non-empty _CLASS.
            If (sFunction = "FixFeatureClass") Then
                Dim sClass As String = pelritoUtils.ExtractJSONfield("_CLASS", ln)
                If Not (sClass = "") Then
                    ln = pelritoUtils.ReplaceJSONfield("_CLASS", sArgs, ln)
                End If
            ElseIf (sFunction = "SetZoneID") Then
                Dim sZone As String = pelritoUtils.ExtractJSONfield(sArgs, ln)
                Dim sNewFOID As String = sZone & "-" & iFOID.ToString
                ln = pelritoUtils.ReplaceJSONfield("ZoneID", sNewFOID, ln)
            ElseIf (sFunction = "FixEsriFOID") Then
                If (sFOID <> "") Then
                    Dim sReplacementFirst = sFOID.Replace("ESRI", sArgs)
                    ln = pelritoUtils.ReplaceJSONfield("_FOID", sReplacementFirst, ln)
                End If
            ElseIf (sFunction = "SetInspector") Then
                Dim sInspType As String = pelritoUtils.getCSVField(0, sArgs, "|")
                Dim sFormula As String = pelritoUtils.getCSVField(1, sArgs, "|")

                Dim sInspValue As String = pelritoUtils.ExtractJSONfield(sInspType, ln)
                Dim sInspector As String = "Unknown"
                If (sInspValue <> "") Then
                    sInspector = DescideInspector(sInspValue, sFormula)
                End If
                ln = pelritoUtils.ReplaceJSONfield("inspector", sInspector, ln)
            ElseIf (sFunction = "SetInspFreq") Then
                Dim sInspVal As String = pelritoUtils.ExtractJSONfield(sArgs, ln)
                Dim sNewVal As String = "12 Months"
                If (sInspVal = "3") Then sNewVal = "36 Months"
                If (sInspVal = "2") Then sNewVal = "24 Months"
                If (sInspVal = "1") Then sNewVal = "12 Months"
                ln = pelritoUtils.ReplaceJSONfield("inspFreq", sNewVal, ln)
            ElseIf (sFunction = "SetInspMonth") Then
                Dim sInspVal As String = pelritoUtils.ExtractJSONfield(sArgs, ln)
                Dim sNewVal As String = "January"
                sNewVal = SetToFullMonthName(sInspVal)
                ln = pelritoUtils.ReplaceJSONfield("inspMonth", sNewVal, ln)
                Dim sNext As String = CalcNextInspectionDate(sNewVal)
                ln = pelritoUtils.ReplaceJSONfield("NextInspection", sNext, ln)

            ElseIf (sFunction = "RemoveValue") Then
                ln = pelritoUtils.RemoveJSONfield(sArgs, ln)
            End If

            sw.WriteLine(ln)
            iFOID += 1
        Next

        sw.Close()


        Return True
    End Function

    ''' <summary>
    ''' Builds day 1 of the given month in the current year and parses it with ToDate. A month
    ''' earlier than the current one moves to next year, and the current month stays in this year.
    ''' For example, a month of March seen in June gives 1-March-&lt;next year&gt;.
    ''' </summary>
    Private Function CalcNextInspectionDate(sInspectionMonth As String) As String
        Dim sNextDate As String = "1/" & sInspectionMonth & "/" & DateTime.Now.Year
        Dim dNextDate As DateTime = pelritoUtils.ToDate(sNextDate)

        Dim iNextYear As String
        If Not (dNextDate.Month < DateTime.Now.Month) Then
            iNextYear = DateTime.Now.Year
        Else
            iNextYear = DateTime.Now.Year + 1
        End If

        Return "1-" & sInspectionMonth & "-" & iNextYear
    End Function

    ''' <summary>
    ''' Scans comma-separated from:to pairs and returns the target of the first pair whose from part
    ''' equals sValue exactly, compared case-sensitively; later duplicates are ignored, and no match
    ''' gives Unknown.
    ''' </summary>
    Private Function DescideInspector(sValue As String, sFormula As String) As String
        Dim aData() As String = sFormula.Split(",")
        For Each s In aData
            Dim sFrom As String = pelritoUtils.getCSVField(0, s, ":")
            Dim sTo As String = pelritoUtils.getCSVField(1, s, ":")
            If (sFrom = sValue) Then
                Return sTo
            End If
        Next
        Return "Unknown"
    End Function


End Class
