Imports System.IO.Ports

Namespace ImpressorasCheque
    ''' <summary>
    ''' Porta serial COM n usada pela impressora de cheques Sotomaq (System.IO.Ports.SerialPort).
    ''' O texto sai em Latin-1, um byte por caractere, para que os códigos de campo (ESC Chr(160) ...
    ''' ESC Chr(176)) cheguem à impressora como um só byte.
    ''' </summary>
    Friend Class Rs232

        Public Enum DataParity
            Parity_None = Parity.None
        End Enum

        Public Enum DataStopBit
            StopBit_1 = StopBits.One
        End Enum

        Private _porta As SerialPort

        ''' <summary>
        ''' Abre a porta "COM" &amp; porta. Lança exceção quando a porta não abre.
        ''' </summary>
        Public Sub Open(ByVal porta As Integer, ByVal velocidade As Integer, ByVal bitsDados As Integer, ByVal paridade As DataParity, ByVal bitsParada As DataStopBit, ByVal tamanhoBuffer As Integer)
            Close()
            Dim serial As New SerialPort("COM" & porta.ToString(), velocidade, CType(paridade, Parity), bitsDados, CType(bitsParada, StopBits))
            serial.WriteBufferSize = tamanhoBuffer
            serial.ReadBufferSize = tamanhoBuffer
            serial.Encoding = System.Text.Encoding.GetEncoding(28591)
            serial.Open()
            _porta = serial
        End Sub

        Public Sub Write(ByVal texto As String)
            _porta.Write(texto)
        End Sub

        Public Sub Close()
            If _porta IsNot Nothing Then
                _porta.Close()
                _porta = Nothing
            End If
        End Sub

    End Class
End Namespace
