' Stand-in for the RemObjects SDK serializer, its attributes and its remotable types: it writes
' and reads each field, in order, as length-prefixed bytes.
Namespace RemObjects.SDK

    Public Enum StreamingFormat
        AnsiString
    End Enum

    <AttributeUsage(AttributeTargets.Class)>
    Public Class RemotableAttribute
        Inherits Attribute
        Public Property ActivatorClass As Type
    End Class

    <AttributeUsage(AttributeTargets.Property)>
    Public Class StreamAsAttribute
        Inherits Attribute
        Public ReadOnly Property Format As StreamingFormat
        Public Sub New(aFormat As StreamingFormat)
            Format = aFormat
        End Sub
    End Class

    <AttributeUsage(AttributeTargets.Class)>
    Public Class ActivatorAttribute
        Inherits Attribute
    End Class

    ''' <summary>Creates the blank instance of a remotable type that ReadComplex then fills.</summary>
    Public MustInherit Class TypeActivator
        Public MustOverride Function CreateInstance() As Object
    End Class

    ''' <summary>
    ''' Serializer is concrete here and writes its own length-prefixed binary form, while in the
    ''' RemObjects SDK it is an abstract base whose derived serializers give the binary, XML and
    ''' other formats.
    ''' </summary>
    Public Class Serializer
        Private Shared ReadOnly Ansi As Encoding = Encoding.GetEncoding("iso-8859-1")
        Protected Property Stream As Stream

        Public Sub New(aStream As Stream)
            Stream = aStream
        End Sub

        Public Property RecordStrictOrder As Boolean = True

        Private Sub WriteBytes(aBytes As Byte())
            WriteInt32(Nothing, If(aBytes Is Nothing, -1, aBytes.Length))
            If aBytes IsNot Nothing Then Stream.Write(aBytes, 0, aBytes.Length)
        End Sub

        Private Function ReadBytes(aCount As Integer) As Byte()
            Dim result(aCount - 1) As Byte
            Dim done As Integer = 0
            While done < aCount
                Dim n As Integer = Stream.Read(result, done, aCount - done)
                If n = 0 Then Throw New EndOfStreamException()
                done += n
            End While
            Return result
        End Function

        Private Function ReadString(aEncoding As Encoding) As String
            Dim length As Integer = ReadInt32(Nothing)
            If length < 0 Then Return Nothing
            Return aEncoding.GetString(ReadBytes(length))
        End Function

        Public Sub WriteInt32(aName As String, aValue As Integer)
            Stream.Write(BitConverter.GetBytes(aValue), 0, 4)
        End Sub

        Public Function ReadInt32(aName As String) As Integer
            Return BitConverter.ToInt32(ReadBytes(4), 0)
        End Function

        Public Sub WriteBoolean(aName As String, aValue As Boolean)
            WriteInt32(aName, If(aValue, 1, 0))
        End Sub

        Public Function ReadBoolean(aName As String) As Boolean
            Return ReadInt32(aName) <> 0
        End Function

        Public Sub WriteAnsiString(aName As String, aValue As String)
            WriteBytes(If(aValue Is Nothing, Nothing, Ansi.GetBytes(aValue)))
        End Sub

        Public Function ReadAnsiString(aName As String) As String
            Return ReadString(Ansi)
        End Function

        Public Sub WriteUtf8String(aName As String, aValue As String)
            WriteBytes(If(aValue Is Nothing, Nothing, Encoding.UTF8.GetBytes(aValue)))
        End Sub

        Public Function ReadUtf8String(aName As String) As String
            Return ReadString(Encoding.UTF8)
        End Function

        Public Sub WriteComplex(aName As String, aValue As Types.ComplexType)
            WriteBoolean(aName, aValue IsNot Nothing)
            If aValue IsNot Nothing Then aValue.WriteComplex(Me)
        End Sub

        ''' <summary>Creates the value through the activator that its Remotable attribute names, then fills it.</summary>
        Public Function ReadComplex(aName As String, aType As Type) As Types.ComplexType
            If Not ReadBoolean(aName) Then Return Nothing
            Dim remotable = CType(Attribute.GetCustomAttribute(aType, GetType(RemotableAttribute)), RemotableAttribute)
            Dim activator = CType(System.Activator.CreateInstance(remotable.ActivatorClass), TypeActivator)
            Dim result = CType(activator.CreateInstance(), Types.ComplexType)
            result.ReadComplex(Me)
            Return result
        End Function
    End Class

End Namespace

Namespace RemObjects.SDK.Types

    Public Class Binary
        Inherits MemoryStream
    End Class

    Public MustInherit Class ComplexType
        Implements ComponentModel.INotifyPropertyChanged

        Public Event PropertyChanged As ComponentModel.PropertyChangedEventHandler Implements ComponentModel.INotifyPropertyChanged.PropertyChanged

        Protected Sub TriggerPropertyChanged(aPropertyName As String)
            RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs(aPropertyName))
        End Sub

        Public MustOverride Sub ReadComplex(aSerializer As Serializer)
        Public MustOverride Sub WriteComplex(aSerializer As Serializer)
    End Class

End Namespace
