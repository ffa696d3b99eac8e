' A StringWriter that reports a caller-chosen Encoding instead of its default, so consumers of
' TextWriter.Encoding, such as an XmlWriter declaration, name that encoding.
Imports System.IO
Imports System.Text

Namespace Common
   Public Class EncodedStringWriter
      Inherits StringWriter

      Dim _encoding As Encoding

      Public Sub New(ByVal builder As StringBuilder, ByVal encoding As Encoding)
         MyBase.New(builder)
         _encoding = encoding
      End Sub

      Public Overrides ReadOnly Property Encoding() As Encoding
         Get
            Return _encoding
         End Get
      End Property
   End Class
End Namespace
