' Stand-in for ElnetoShared, the maker's shared library, which can't be had here. It holds only
' the members that the module calls, each doing its work for the console host in stubs/EngineHost.
Imports System.IO

Namespace ElnetoShared

    Public Module CYSUtil

        ''' <summary>
        ''' The stand-in host's title: GetSetting and SaveSetting keep the settings under it, and
        ''' the app data folder bears it.
        ''' </summary>
        Public Function YSUtil_GetAppTitle() As String
            Return "EngineHost"
        End Function

        Public Function YSUtil_GetAppDataFolder(ByVal allUsers As Boolean) As String
            Dim root As Environment.SpecialFolder = If(allUsers, Environment.SpecialFolder.CommonApplicationData, Environment.SpecialFolder.ApplicationData)
            Dim folder As String = Path.Combine(Environment.GetFolderPath(root), YSUtil_GetAppTitle())
            Directory.CreateDirectory(folder)
            Return folder & Path.DirectorySeparatorChar
        End Function

        ''' <summary>
        ''' The console host has no window, so the message goes to standard error. Nobody answers.
        ''' </summary>
        Public Function YSUtil_MsgBox(ByVal message As String, Optional ByVal buttons As MsgBoxResult = MsgBoxResult.Ok, Optional ByVal title As String = "") As MsgBoxResult
            Console.Error.WriteLine(title & ": " & message)
            Return buttons
        End Function

        ''' <summary>
        ''' No volume licence can be had here, so this always refuses: there is no licensed user.
        ''' </summary>
        Public Function YSUtil_GetUserNameFromVolumeLicenses() As String
            Return ""
        End Function

        ''' <summary>
        ''' The 1-based position of pattern in text, or 0. An empty pattern matches nothing.
        ''' </summary>
        Public Function YSUtil_Compare(ByVal text As String, ByVal pattern As String) As Integer
            If pattern = "" Then Return 0
            Return InStr(text, pattern)
        End Function

        Public Function OutlookTypeName(ByVal item As Object) As String
            Return TypeName(item)
        End Function

    End Module

    Public Class CLog

        ''' <summary>
        ''' Appends one line to the log file in the app data folder. Every line is written, so
        ''' forceIt changes nothing.
        ''' </summary>
        Public Sub SaveMessage(ByVal section As String, ByVal functionName As String, ByVal message As String, ByVal forceIt As Boolean)
            Dim line As String = Now.ToString("yyyy-MM-dd HH:mm:ss") & vbTab & section & vbTab & functionName & vbTab & message
            File.AppendAllText(YSUtil_GetAppDataFolder(False) & "log.txt", line & Environment.NewLine)
        End Sub

    End Class

    ''' <summary>
    ''' Splits a keyword list into phrases on KeywordListDelimiter (a space unless set). Text in
    ''' double quotes is one phrase, without its quotes. Phrases are trimmed and empty ones dropped.
    ''' </summary>
    Public Class CKeywords
        Private m_delimiter As String = " "
        Private m_keywordList As String = ""
        Private ReadOnly m_phrases As New List(Of String)

        Public Property KeywordListDelimiter() As String
            Get
                Return m_delimiter
            End Get
            Set(ByVal value As String)
                m_delimiter = value
            End Set
        End Property

        Public Property KeywordList() As String
            Get
                Return m_keywordList
            End Get
            Set(ByVal value As String)
                m_keywordList = value
                m_phrases.Clear()
                Dim phrase As String = ""
                Dim quoted As Boolean = False
                Dim text As String = value & m_delimiter
                Dim i As Integer = 1
                While i <= Len(text)
                    If Mid(text, i, 1) = """" Then
                        quoted = Not quoted
                    ElseIf Not quoted And Mid(text, i, Len(m_delimiter)) = m_delimiter Then
                        If Trim(phrase) <> "" Then m_phrases.Add(Trim(phrase))
                        phrase = ""
                        i += Len(m_delimiter) - 1
                    Else
                        phrase &= Mid(text, i, 1)
                    End If
                    i += 1
                End While
                If Trim(phrase) <> "" Then m_phrases.Add(Trim(phrase))
            End Set
        End Property

        Public Function PhraseCount() As Integer
            Return m_phrases.Count
        End Function

        Public Function PhraseItem(ByVal index As Integer) As String
            Return m_phrases(index)
        End Function

    End Class

End Namespace
