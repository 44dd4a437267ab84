' Packs exported files into a zip archive and checks an exported XML file against a DTD.
' ValidateXML first has MakeDoctype rewrite the file in place, so that its declaration names a DTD
' with the file's own base name and its root becomes PLANT_PROJECT. The file is then read through
' a DTD-validating reader. Validation errors arrive through the lcSettings event handler, which
' clears the shared lcValidationXML_DTD flag.
Imports System.Data.SqlClient
Imports System.Xml
Imports System.Xml.XPath
Imports System.IO
Imports System.Text
Imports System.Security.Cryptography
Imports CalraVia.Magrathea.MagratheaUtils
Imports CyneVex
Imports BTDBEngine
Imports CalraVia.Core
Imports CalraVia.Core.Utils


Partial Public Class ConnectorInterface


#Region "ProgressBar update handler"
#End Region


#Region "ACT Export"

    Private Function ACTExportZipFile(ByVal FileMHZin As String, ByVal Files() As String) As Boolean
        Ins2Log("ACTExportZipFile", "========= Start procedure =========")
        Try
            ExportMHZState(enStepExport.PackMHZ, lccTotStepExport)
            ' Deleting the old archive first makes the zip get built fresh.
            If (File.Exists(FileMHZin)) Then File.Delete(FileMHZin)
            Dim strList As New List(Of String)
            ' Paths that do not exist are skipped silently, so the archive may hold fewer files
            ' than were passed.
            For Each New_File As String In Files
                If (File.Exists(New_File)) Then strList.Add(New_File)
            Next

            BTUtil.Zip(FileMHZin, "", strList)

            Return True
        Catch ex As Exception
            Ins2Log("ACTExportZipFile", ex.ToString)
            ' Any failure, in deletion or zipping, is logged and reported as False instead of
            ' propagating.
            Return False
        End Try
    End Function

#End Region

#Region "Validate"




    ''' <summary>
    ''' Verifica se il file XML è coerente con il file DTD 
    ''' </summary>
    Private Function ValidateXML(ByVal FileName As String) As Boolean

        Ins2Log("ValidateXML", "========= Start procedure =========")

        Try

            ' MakeDoctype returns a Boolean, so comparing with 0 means it failed; without the
            ' inserted DOCTYPE there would be no DTD to validate against.
            If MakeDoctype(FileName) = 0 Then Return False

            ' Assigning to this event-bound field hooks lcSettings_ValidationEventHandler to the
            ' new instance.
            lcSettings = New XmlReaderSettings()
            lcSettings.ValidationType = ValidationType.DTD
            lcSettings.ProhibitDtd = False
            lcSettings.XmlResolver = New XmlUrlResolver() ' the DTD beside the file; no resolver (the default on net48 and Mono) reads none
            Using Document As XmlReader = XmlReader.Create(FileName, lcSettings)


            ' The flag is reset before reading; reading to the end makes the reader validate every
            ' node, and any error event turns it False.
            lcValidationXML_DTD = True
            While Document.Read()

            End While
            End Using

            lcSettings = Nothing

            If lcValidationXML_DTD Then
                Ins2Log("ValidateXML", "Procedure Ok")
                Return True
          
            Else
                Return False
            End If


        Catch ex As Exception
            Ins2Log("ValidateXML", ex.ToString)
            Return False
        End Try

    End Function

    Private Sub lcSettings_ValidationEventHandler(ByVal sender As Object, ByVal e As System.Xml.Schema.ValidationEventArgs) Handles lcSettings.ValidationEventHandler
        ' Nothing is thrown here, so reading continues and every problem gets logged.
        lcValidationXML_DTD = False
        Ins2Log("ValidationCallBack", e.Message.ToString())
    End Sub

    Private Function MakeDoctype(ByVal FileName As String) As Boolean
        Ins2Log("MakeDoctype", "========= Start procedure =========")
        Try
            'Carica il file XML 
            Dim fileReader As StreamReader
            Dim strContenuto As String
            fileReader = New StreamReader(FileName)
            strContenuto = fileReader.ReadToEnd()
            fileReader.Close()
            Dim appStringa As String
            Dim nPos As Long
            'Cerca la stringa "encoding" che delimita l'inizio del TAG MYHOME_PROJECT
            nPos = InStr(LCase(strContenuto), "encoding=""utf-8""?>")
            If nPos > 0 Then
                Dim lenStringa As Long
                lenStringa = Len("encoding=""utf-8""?>")
                appStringa = Mid(strContenuto, nPos, lenStringa)
                Dim filenamepath As String = System.IO.Path.GetFileNameWithoutExtension(FileName)
                ' For C:\out\proj.xml this gives encoding="utf-8" standalone="no" ?><!DOCTYPE
                ' PLANT_PROJECT SYSTEM "proj.dtd">.
                Dim appStringa2 As String = "encoding=""utf-8"" standalone=""no"" ?>" & "<!DOCTYPE PLANT_PROJECT SYSTEM " & """" & filenamepath & ".dtd" & """>" & " "
                strContenuto = Replace(strContenuto, appStringa, appStringa2)
                strContenuto = Replace(strContenuto, "<MYHOME_PROJECT", "<PLANT_PROJECT")
                strContenuto = Replace(strContenuto, "</MYHOME_PROJECT>", "</PLANT_PROJECT>")
                'esporta il tutto nel file XML 
                Dim outFile1 As StreamWriter
                ' The source is overwritten, so a second call no longer finds the original
                ' declaration and fails.
                outFile1 = New StreamWriter(FileName)
                outFile1.Write(strContenuto)
                outFile1.Close()

                Ins2Log("MakeDoctype", "Procedure Ok")
                Return True
            Else
                Throw New Exception("ERR:file not valid")
            End If

        Catch ex As Exception
            Ins2Log("MakeDoctype", ex.ToString)
            Return False
        End Try
    End Function


#End Region

End Class
