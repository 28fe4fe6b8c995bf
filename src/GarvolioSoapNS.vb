' Reads the service namespace from a data file in the application's base directory, keeping only
' the last line read.
Imports System.IO

Public Class GarvolioSoapNS

    Public Shared Function BuildServiceNamespace() As String
        Dim result As String
        Dim reader As StreamReader
        Dim line As String = ""
        Dim fileName As String = AppDomain.CurrentDomain.BaseDirectory & "TaxisGarvolioSoapNameSpace.dat"
        Try
            If File.Exists(fileName) Then
                reader = File.OpenText(fileName)
                While reader.Peek() <> -1
                    line = reader.ReadLine()
                End While
                reader.Close()
            Else
                ' A missing file gives this marker text rather than an exception.
                line = "NOT FOUND"
            End If
            result = line
        Catch ex As ArgumentNullException
            result = ""
        End Try
        Return result
    End Function

End Class
