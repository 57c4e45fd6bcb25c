' Wraps one TCP connection. Conectar opens a new TcpClient to the host and port held in the
' properties, keeps its stream in Stm and starts a background thread running LeerSocket. That
' thread raises DatosRecibidos for each chunk until a read returns zero or fails, then raises
' ConexionTerminada. EnviarDatos and Desconectar share the same Stm, so Conectar must succeed
' before either has anything to write to or close.
Imports System.Net.Sockets
Imports System.Text

Public Class clsCliente
    Private WithEvents tcpClnt As New TcpClient
    Private Stm As IO.Stream
    Private m_IPDelHost As String
    Private m_PuertoDelHost As String
    Private m_EstoyConectado As Boolean
    ''' <summary>
    ''' Milliseconds; Conectar applies it only as SendTimeout, so reads have no timeout.
    ''' </summary>
    Private m_TimeoutComunicaciones As Integer = 300
    Private m_Nombre As String = ""


    Public Event ConexionTerminada()
    Public Event DatosRecibidos(ByVal datos() As Byte)
    Public Event ConexionRealizada()

    Property Nombre() As String
        Get
            Nombre = m_Nombre
        End Get
        Set(ByVal Value As String)
            m_Nombre = Value
        End Set
    End Property

    Property IPDelHost() As String
        Get
            IPDelHost = m_IPDelHost
        End Get
        Set(ByVal Value As String)
            m_IPDelHost = Value
        End Set
    End Property

    Property PuertoDelHost() As String
        Get
            PuertoDelHost = m_PuertoDelHost
        End Get
        Set(ByVal Value As String)
            m_PuertoDelHost = Value
        End Set
    End Property

    Property TimeoutComunicaciones() As Integer
        Get
            TimeoutComunicaciones = m_TimeoutComunicaciones
        End Get
        Set(ByVal Value As Integer)
            m_TimeoutComunicaciones = Value
        End Set
    End Property

    ReadOnly Property EstoyConectado() As Boolean
        Get
            EstoyConectado = m_EstoyConectado
        End Get
    End Property


    Function Conectar(ByRef Mensaje As String) As Boolean
        Try
            ' A fresh TcpClient on every call; CInt on a non-numeric PuertoDelHost throws into the
            ' Catch, returning False with the message.
            Me.tcpClnt = New System.Net.Sockets.TcpClient()
            Me.tcpClnt.SendTimeout = m_TimeoutComunicaciones
            tcpClnt.Connect(Trim(IPDelHost), CInt(PuertoDelHost))
            Stm = tcpClnt.GetStream
            ' DatosRecibidos and ConexionTerminada are raised on this thread, so handlers touching
            ' UI must marshal back themselves.
            Dim Lector As New Threading.Thread(AddressOf LeerSocket) With {.IsBackground = True}
            Lector.Start()
            m_EstoyConectado = True
            RaiseEvent ConexionRealizada()
            Return True
        Catch ex As Exception
            Mensaje = ex.Message
            m_EstoyConectado = False
            Return False
        End Try
    End Function

    Sub EnviarDatos(ByVal Datos As String)
        Try
            Dim dato As Byte()
            ' ASCII turns non-ASCII characters into '?'. A write failure here calls Desconectar,
            ' while the byte overload only returns False.
            dato = System.Text.Encoding.ASCII.GetBytes(Datos)
            If Stm IsNot Nothing Then
                Stm.Write(dato, 0, dato.Length)
            End If
        Catch ex As Exception
            Desconectar()
        End Try
    End Sub

    Function EnviarDatos(ByVal Datos() As Byte) As Boolean
        Try
            If Stm IsNot Nothing Then
                Stm.Write(Datos, 0, Datos.Length)
                Return True
            End If
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Before any Conectar, Stm is Nothing, so Close throws, the Catch returns False and no event
    ''' is raised.
    ''' </summary>
    Function Desconectar() As Boolean
        Try
            Stm.Close()
            Stm.Dispose()
            m_EstoyConectado = False
            RaiseEvent ConexionTerminada()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function


    Private Sub Conexion_Cortada_By_Destino()

    End Sub

    Private Sub LeerSocket()
        Dim resultado As Integer = 0
        Dim bytes() As Byte
        While True
            Try
                ReDim bytes(2048)
                resultado = Stm.Read(bytes, 0, bytes.Length)
                ' Trims the 2049-byte buffer to the bytes actually read; a read of 0 means the
                ' destination closed the connection.
                ReDim Preserve bytes(resultado - 1)
                If tcpClnt.Connected AndAlso resultado > 0 Then
                    ' Dumps each chunk as hex to the console, e.g. bytes 10 and 255 print as
                    ' "0A-FF".
                    System.Console.WriteLine(BitConverter.ToString(bytes))
                    RaiseEvent DatosRecibidos(bytes)
                Else
                    Exit While
                End If


            Catch ex As Exception
                Exit While
            End Try
        End While
        ' Reached on every exit from the loop, whether by a zero-byte read, a failed read or a
        ' lost connection.
        RaiseEvent ConexionTerminada()
    End Sub

End Class
