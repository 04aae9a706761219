Imports Zalrovan.Mos.Mos2016.Core

''' <summary>
''' Stands in for the exam program that loads the task classes: grades one task on two .docx
''' files, or backs up and restores the Word settings files of a task.
''' </summary>
Public Module Program

    Function Main(args As String()) As Integer
        If args.Length >= 4 AndAlso args(0) = "verify" Then
            Dim verifier = TryCast(CreateTask("Verifier", args(1)), AbstractWordprocessingDocumentVerifier)
            If verifier Is Nothing Then Return Fail("unknown task: " & args(1))
            For Each file In {args(2), args(3)}
                If Not IO.File.Exists(file) Then Return Fail("missing file: " & file)
            Next
            Dim mode = If(args.Length > 4 AndAlso args(4) = "real", VerifyMode.Real, VerifyMode.Practice)
            Dim passed = verifier.Verify(args(2), args(3), mode)
            Console.WriteLine("{0} {1}: {2}", args(1), mode, If(passed, "passed", "failed"))
            Return 0
        End If
        If args.Length >= 2 AndAlso (args(0) = "backup" OrElse args(0) = "restore") Then
            Dim worker = TryCast(CreateTask("SettingsWorker", args(1)), AbstractSettingsWorker)
            If worker Is Nothing Then Return Fail("unknown task: " & args(1))
            Dim mode = If(args.Length > 2 AndAlso args(2) = "work", RestoreMode.BackupWork, RestoreMode.NoBackup)
            If args(0) = "backup" Then worker.BackupSettings(mode) Else worker.RestoreSettings(mode)
            Console.WriteLine("{0} {1} {2}: done", args(0), args(1), mode)
            Return 0
        End If
        Return Fail("usage: verify TASK WORK.docx ANSWER.docx [real] | backup TASK [work] | restore TASK [work]")
    End Function

    ''' <summary>The class of the task by its name: 2.2.5 is Verifier2_2_5.</summary>
    Private Function CreateTask(kind As String, task As String) As Object
        Dim type = GetType(Zalrovan.Mos.Word2016.SettingsWorker5_1_4).Assembly.GetType("Zalrovan.Mos.Word2016." & kind & task.Replace(".", "_"))
        Return If(type Is Nothing, Nothing, Activator.CreateInstance(type))
    End Function

    Private Function Fail(message As String) As Integer
        Console.Error.WriteLine(message)
        Return 1
    End Function

End Module
