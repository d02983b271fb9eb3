' Stand-in for Jayrock.Json.JsonTextWriter (Jayrock is not served here): the calls AOAjax.aspx.vb makes,
' handed on to Newtonsoft.Json's JsonTextWriter, which writes straight to the given TextWriter.
Imports System.IO

Namespace Jayrock.Json

    Public Class JsonTextWriter
        Private ReadOnly _w As Newtonsoft.Json.JsonTextWriter

        Public Sub New(ByVal writer As TextWriter)
            _w = New Newtonsoft.Json.JsonTextWriter(writer)
        End Sub

        Public Sub WriteStartArray()
            _w.WriteStartArray()
        End Sub

        Public Sub WriteEndArray()
            _w.WriteEndArray()
            _w.Flush()
        End Sub

        Public Sub WriteStartObject()
            _w.WriteStartObject()
        End Sub

        Public Sub WriteEndObject()
            _w.WriteEndObject()
            _w.Flush()
        End Sub

        Public Sub WriteMember(ByVal name As String)
            _w.WritePropertyName(name)
        End Sub

        Public Sub WriteValue(ByVal value As String)
            _w.WriteValue(value)
        End Sub
    End Class

End Namespace
