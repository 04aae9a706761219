Imports System.IO

Public NotInheritable Class StringUtility

    ''' <summary>Removes the spaces at both ends and the new lines and spaces at the end.</summary>
    Public Shared Function TrimSpaceAndEndNewLine(text As String) As String
        Return text.Trim(" "c, "　"c, ControlChars.Tab).TrimEnd(ControlChars.Cr, ControlChars.Lf, " "c, "　"c, ControlChars.Tab)
    End Function

End Class

Public NotInheritable Class FileUtility

    ''' <summary>The folder where Word keeps Word.officeUI (LocalApplicationData\Microsoft\Office).</summary>
    Public Shared Function GetOfficeUiSettingsDirectory() As DirectoryInfo
        Return New DirectoryInfo(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Microsoft", "Office"))
    End Function

End Class

Public NotInheritable Class LogUtility

    ''' <summary>The log file: LocalApplicationData\Zalrovan\Mos2016\Core.log.</summary>
    Public Shared ReadOnly Property LogFile As String
        Get
            Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Zalrovan", "Mos2016", "Core.log")
        End Get
    End Property

    ''' <summary>Appends the exception, its kind and the message to the log file.</summary>
    Public Shared Sub WriteException(ex As Exception, type As TraceEventType, message As String)
        ' One writer at a time: verifiers that fail together must not lock each other out of the file.
        SyncLock Lock
            Directory.CreateDirectory(Path.GetDirectoryName(LogFile))
            File.AppendAllText(LogFile, String.Format("{0:o} {1} {2}{3}{4}{3}", DateTime.Now, type, message, Environment.NewLine, ex))
        End SyncLock
    End Sub

    Private Shared ReadOnly Lock As New Object

End Class
