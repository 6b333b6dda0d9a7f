Imports NAudio.Wave

Namespace Audio
    ''' <summary>A wave stream that starts again from the beginning when it reaches the end (call-progress tones).</summary>
    Public Class LoopStream
        Inherits WaveStream

        ''' <summary>
        ''' The wrapped stream; this class passes its format, length and position straight through,
        ''' so after a wrap Position reads small again.
        ''' </summary>
        Private ReadOnly m_Source As WaveStream

        Public Sub New(ByVal source As WaveStream)
            m_Source = source
        End Sub

        Public Overrides ReadOnly Property WaveFormat As WaveFormat
            Get
                Return m_Source.WaveFormat
            End Get
        End Property

        Public Overrides ReadOnly Property Length As Long
            Get
                Return m_Source.Length
            End Get
        End Property

        Public Overrides Property Position As Long
            Get
                Return m_Source.Position
            End Get
            Set(value As Long)
                m_Source.Position = value
            End Set
        End Property

        ''' <summary>
        ''' Fills the whole request by rewinding the source whenever it runs dry, so it returns
        ''' fewer than count bytes only when a read at position 0 yields nothing. For example, with
        ''' count 4000 and 1000 bytes left, it reads 1000, gets 0, rewinds and reads the other 3000.
        ''' </summary>
        Public Overrides Function Read(buffer() As Byte, offset As Integer, count As Integer) As Integer
            Dim iTotal As Integer = 0
            While iTotal < count
                Dim iRead As Integer = m_Source.Read(buffer, offset + iTotal, count - iTotal)
                If iRead = 0 Then
                    ' A zero read at position 0 means the source holds no data; stopping here
                    ' keeps the loop from spinning forever.
                    If m_Source.Position = 0 Then Exit While
                    m_Source.Position = 0
                End If
                iTotal += iRead
            End While
            Return iTotal
        End Function
    End Class
End Namespace
