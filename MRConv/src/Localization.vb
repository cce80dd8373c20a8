' Supplies translated interface strings. The language is read from the current user's registry.
' For any language but English, a .lng file of that name in a Localization folder beside the
' application is parsed into a shared key/translation dictionary. GetLS returns the translation,
' or the key itself when there is none or the language is English, after swapping a hard-coded
' product name for productname.
Imports System.IO
Imports System.Text

Public Class Localization

    ''' <summary>
    ''' Cache of key/translation pairs. LoadStrings fills it, and GetLS reloads it while it is empty
    ''' or holds another language than the one set now.
    ''' </summary>
    Public Shared dictionary As Dictionary(Of String, String) = New Dictionary(Of String, String)
    ''' <summary>
    ''' Language the dictionary was last filled for; GetLS reloads when the registry names a
    ''' different one.
    ''' </summary>
    Private Shared loadedLanguage As String
    Public Shared language As String = "English"
    ''' <summary>
    ''' Decides which of two hard-coded product names GetLS replaces with this value in every
    ''' returned string.
    ''' </summary>
    Public Shared productname As String = "CYDAZO"
    '-----------------------------------------------
    'constructor
    '-----------------------------------------------
    Public Sub New()
        GetLanguage()
        If language <> "English" Then LoadStrings()
    End Sub


    '-----------------------------------------------
    'This routine find the current language
    '-----------------------------------------------
    Public Shared Sub GetLanguage()
        Dim temp As Object

        ' A missing key or value gives Nothing, which falls back to English.
        temp = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\SOFTWARE\Lantario Software\CustomOptions", _
                                            "ModelRisk_Lang", Nothing)
        If temp Is Nothing Then
            Localization.language = "English"
        Else
            Localization.language = temp.ToString
        End If
    End Sub

    '-----------------------------------------------
    'Loads all the strings from the language file 
    'create the dictionary of key/translation
    '-----------------------------------------------
    Public Shared Sub LoadStrings()
        Dim localePath As String
        Dim fileEncoding As Encoding
        Dim strLoad As String
        Dim searchPosit As Integer = 0
        Dim posit1 As Integer
        Dim posit2 As Integer
        Dim posit3 As Integer, posit4 As Integer
        Dim key As String
        Dim value As String
        Dim StrE As String = ""
        Dim lineBreaks As Char() = New [Char](2) {}
        lineBreaks(0) = System.Convert.ToChar(13)
        lineBreaks(1) = System.Convert.ToChar(10)

        localePath = My.Application.Info.DirectoryPath & "\Localization\" & language & ".lng"
        ' Entries of a language loaded before are dropped, so they cannot win over this one's.
        dictionary.Clear()
        loadedLanguage = language
        ' Opened only to learn the encoding: Peek makes the reader check for a byte order mark,
        ' falling back to UTF-8, and the whole file is then read with that encoding.
        Dim sr As New StreamReader(localePath, System.Text.Encoding.UTF8, True)
        sr.Peek()
        fileEncoding = sr.CurrentEncoding
        sr.Close()

        strLoad = My.Computer.FileSystem.ReadAllText(localePath, fileEncoding)

        ' Each entry sits between <e> and </e>, its key before <v> and its value between <v> and
        ' </v>; a leading <form=.../> tag is cut off the key. For example
        ' <e><form=Main/>Open<v>Ouvrir</v></e> gives key Open and value Ouvrir.
        posit1 = strLoad.IndexOf("<e>", searchPosit) 'find the first entry
        While (posit1 <> -1)
            posit2 = strLoad.IndexOf("</e>", posit1)
            searchPosit = posit2 + 1

            Dim strInternal As String = strLoad.Substring(posit1 + 3, posit2 - (posit1 + 3))

            posit3 = strInternal.IndexOf("<v>")
            posit4 = strInternal.IndexOf("</v>")
            key = strInternal.Substring(0, posit3)

            If key.Contains("<form") Then
                Dim formtext As String = key.Substring(key.IndexOf("<form=") + 6, key.IndexOf("/>") - (key.IndexOf("<form=") + 6))
                key = key.Substring(key.IndexOf("/>") + 2)
            End If
            value = strInternal.Substring(posit3 + 3, posit4 - (posit3 + 3))

            ' Carriage returns and line feeds around key and value are trimmed.
            key = key.Trim(lineBreaks)
            value = value.Trim(lineBreaks)
            ' The first entry for a key wins; later duplicates are ignored.
            If dictionary.TryGetValue(key, StrE) Then
                'already added this value to the dict   
                ' skip this value
            Else
                dictionary.Add(key, value)
            End If
            'search for a new entry
            posit1 = strLoad.IndexOf("<e>", searchPosit)
        End While
    End Sub

    '-----------------------------------------------
    'Returns the string for the given key
    '-----------------------------------------------
    Public Overloads Shared Function GetLS(ByVal [key] As String) As String
        ' The registry is read on every call, so a language change takes effect on the next lookup
        ' and reloads the dictionary.
        GetLanguage()

        If language <> "English" Then
            Dim value As String = ""

            If dictionary Is Nothing Or dictionary.Count = 0 Or loadedLanguage <> language Then
                LoadStrings()
            End If

            If dictionary.TryGetValue([key], value) Then
                If productname = "ModelRisk" Then
                    Return value.Replace("CYDAZO", productname)
                Else
                    Return value.Replace("ModelRisk", productname)
                End If
            Else
                If productname = "ModelRisk" Then
                    Return [key].Replace("CYDAZO", productname)
                Else
                    Return [key].Replace("ModelRisk", productname)
                End If
            End If
        Else
            If productname = "ModelRisk" Then
                Return [key].Replace("CYDAZO", productname)
            Else
                Return [key].Replace("ModelRisk", productname)
            End If
        End If

    End Function
End Class
