' Stands in for Chilkat.Zip (a licensed component with no key here): the appended files, data and strings go into DotNetZip's self-extractor.
Imports Ionic.Zip

Namespace Chilkat
    Public Class Zip
        Private ReadOnly archive As New ZipFile
        Public Property AutoTemp As Boolean
        Public Property ExeSilentProgress As Boolean
        Public Property ExeNoInterface As Boolean
        Public Property ExeFinishNotifier As Boolean ' DotNetZip's self-extractor has no such option
        Public Property ExeWaitForSetup As Boolean ' likewise (its console flavor always waits)
        Public Property TempDir As String
        Public Property AutoRun As String
        Public Property AutoRunParams As String
        Public Property ExeUnzipDir As String
        Public Property ExeIconFile As String
        Public Property OemCodePage As Integer

        ' no unlock code can be checked here
        Public Function UnlockComponent(unlockCode As String) As Boolean
            Return False
        End Function

        Public Function AppendOneFileOrDir(fileOrDirPath As String, saveExtraPath As Boolean) As Boolean
            If saveExtraPath Then archive.UpdateItem(fileOrDirPath) Else archive.UpdateItem(fileOrDirPath, "")
            Return True
        End Function

        Public Function AppendData(fileName As String, data As Byte()) As Boolean
            archive.UpdateEntry(fileName, data)
            Return True
        End Function

        Public Function AppendString(fileName As String, str As String) As Boolean
            archive.UpdateEntry(fileName, Text.Encoding.Default.GetBytes(str))
            Return True
        End Function

        Public Function WriteExe(exePath As String) As Boolean
            If OemCodePage > 0 Then
                For Each entry In archive.Entries ' file names in the OEM code page
                    entry.AlternateEncoding = Text.Encoding.GetEncoding(OemCodePage)
                    entry.AlternateEncodingUsage = ZipOption.Always
                Next
            End If
            If IO.Directory.Exists(TempDir) Then archive.TempFileFolder = TempDir
            archive.SaveSelfExtractor(exePath, New SelfExtractorSaveOptions With {
                .Flavor = If(ExeNoInterface, SelfExtractorFlavor.ConsoleApplication, SelfExtractorFlavor.WinFormsApplication),
                .Quiet = ExeSilentProgress,
                .RemoveUnpackedFilesAfterExecute = AutoTemp,
                .DefaultExtractDirectory = ExeUnzipDir,
                .ExtractExistingFile = ExtractExistingFileAction.OverwriteSilently,
                .PostExtractCommandLine = If(AutoRun > "", """" & AutoRun & """ " & AutoRunParams, Nothing),
                .IconFile = If(IO.File.Exists(ExeIconFile), ExeIconFile, Nothing)})
            ' This stub always returns True, and a failed save throws from DotNetZip instead.
            ' Chilkat reports a failure by returning False.
            Return True
        End Function
    End Class
End Namespace
