' Accumulates text for COM callers: Add appends to one StringBuilder, value returns everything
' appended so far, and Reset or Empty clear it identically.
Imports System.Runtime.InteropServices
Imports System.Text

Namespace Classes
<ComVisibleAttribute(True)> _
Public Class clsString

    Private m_arrString As StringBuilder

    Public Sub New()
        m_arrString = New StringBuilder()
    End Sub

    Public Sub Reset()

        ' Setting Length to zero discards the text but keeps the builder's allocated capacity.
        m_arrString.Length = 0

    End Sub
    Public Sub Empty()

        m_arrString.Length = 0

    End Sub

    Public ReadOnly Property value() As String

        Get
            Dim str As String
            str = m_arrString.ToString
            Return str
        End Get

    End Property

    Public Sub Add(ByVal strValue As String)

        m_arrString.Append(strValue)

    End Sub

End Class
End Namespace
