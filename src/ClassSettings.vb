' Keeps settings as key/value rows in an XML file whose location, like the data folder, can be
' overridden by command-line arguments. Read and Write reload the whole file through Load on every
' call, and Write saves the full table back.
Imports System.IO
Imports System.Xml.Serialization

Public Class ClassSettings

    Private data As dsSettings.SettingsDataTable
    Private Shared DEFAULT_FILENAME As String = "c:\IntraSell_Net\IntraSell_Net_Settings.xml"
    Private Shared DEFAULT_DATA_PATH As String = "c:\IntraSell_Net\"
    
    ''' <summary>
    ''' The first argument starting with "configfile" wins, e.g. "configfile=d:\s.xml" gives
    ''' "d:\s.xml"; "localconfig" must match a whole argument and gives a name relative to the
    ''' current directory.
    ''' </summary>
    Public Shared Function GetFileName() As String


        Dim commandLineArgs As String() = Environment.GetCommandLineArgs

   
        For Each s In commandLineArgs
            If s.StartsWith("configfile") Then
                Return s.Split("=")(1)
            End If
        Next
        If commandLineArgs.Contains("localconfig") Then
            GetFileName = "IntraSell_Net_Settings.xml"
        Else
            GetFileName = DEFAULT_FILENAME
        End If
    End Function

    ''' <summary>
    ''' Any argument starting with "data" matches, so "database=x" also returns "x".
    ''' </summary>
    Public Shared Function GetDataPath() As String

        Dim commandLineArgs As String() = Environment.GetCommandLineArgs


        For Each s In commandLineArgs
            If s.StartsWith("data") Then
                Return s.Split("=")(1)
            End If
        Next

        Return DEFAULT_DATA_PATH

    End Function

    ''' <summary>
    ''' Builds a fresh table each time, left empty when the file is missing.
    ''' </summary>
    Private Sub Load()
        data = New dsSettings.SettingsDataTable()
        If File.Exists(GetFileName()) Then
            data.ReadXml(GetFileName())
        End If

    End Sub

    ''' <summary>
    ''' Values that cannot convert to Boolean throw inside and come back as False.
    ''' </summary>
    Public Function ReadBoolean(ByVal key As String) As Boolean
        Try
            Return Read(key)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the first matching row's value, or Nothing when none matches or reading fails.
    ''' </summary>
    Public Function Read(ByVal key As String) As String

        Try

            Load()

           
            For Each sr As dsSettings.SettingsRow In data

                If sr.Key = key Then
                    Return sr.Value

                End If
            Next

            Return Nothing

        Catch ex As Exception
            Return Nothing

        End Try
    End Function

    ''' <summary>
    ''' Every row with this key is updated, and a row is added only if none matched; errors
    ''' propagate.
    ''' </summary>
    Public Sub Write(ByVal key As String, ByVal value As String)

        Load()

        Dim foundRow As Boolean
        foundRow = False

        For Each sr As dsSettings.SettingsRow In data

            If sr.Key = key Then
                sr.Value = value
                foundRow = True
            End If
        Next

        If Not foundRow Then
            Dim newRow As dsSettings.SettingsRow = data.NewSettingsRow
            newRow.Key = key
            newRow.Value = value
            data.Rows.Add(newRow)
        End If

        data.WriteXml(GetFileName)

    End Sub

End Class
