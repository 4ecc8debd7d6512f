' Carries a file's name, size and type name as a remotable complex type for the RemObjects SDK.
' The serializer calls WriteComplex to put the three fields on the wire. To read them back, it
' takes a fresh instance from TFileInfo_Activator's CreateInstance and fills it through
' ReadComplex. Each property setter raises a change notification through TriggerPropertyChanged,
' so reading a message also raises one notification per field.
Namespace SmartIMSLibrary

    <System.Reflection.Obfuscation(Exclude:=True)> _
    <RemObjects.SDK.Remotable(ActivatorClass:=GetType(TFileInfo_Activator))> _
    Public Class TFileInfo
        Inherits RemObjects.SDK.Types.ComplexType

        Private __FileName As String
        Private __Size As Integer
        Private __TypeName As String

        <System.Diagnostics.DebuggerNonUserCode()> _
        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' FileName and TypeName are streamed as ANSI strings, matching the ReadAnsiString and
        ''' WriteAnsiString calls below.
        ''' </summary>
        <RemObjects.SDK.StreamAs(RemObjects.SDK.StreamingFormat.AnsiString)> _
        Public Overridable Property FileName() As String
            Get
                Return __FileName
            End Get
            Set(ByVal value As String)
                __FileName = value
                TriggerPropertyChanged("FileName")
            End Set
        End Property

        Public Overridable Property Size() As Integer
            Get
                Return __Size
            End Get
            Set(ByVal value As Integer)
                __Size = value
                TriggerPropertyChanged("Size")
            End Set
        End Property

        <RemObjects.SDK.StreamAs(RemObjects.SDK.StreamingFormat.AnsiString)> _
        Public Overridable Property TypeName() As String
            Get
                Return __TypeName
            End Get
            Set(ByVal value As String)
                __TypeName = value
                TriggerPropertyChanged("TypeName")
            End Set
        End Property

        ''' <summary>
        ''' Both branches read FileName, Size and TypeName in the same order, so the wire layout
        ''' does not depend on RecordStrictOrder. Any change here must mirror WriteComplex field for
        ''' field and in order.
        ''' </summary>
        Public Overrides Sub ReadComplex(ByVal aSerializer As RemObjects.SDK.Serializer)
            If aSerializer.RecordStrictOrder Then
                FileName = aSerializer.ReadAnsiString("FileName")
                Size = aSerializer.ReadInt32("Size")
                TypeName = aSerializer.ReadAnsiString("TypeName")
            Else
                FileName = aSerializer.ReadAnsiString("FileName")
                Size = aSerializer.ReadInt32("Size")
                TypeName = aSerializer.ReadAnsiString("TypeName")
            End If
        End Sub

        ''' <summary>
        ''' Writes in the order ReadComplex expects, so adding a field means adding it to both
        ''' methods at the same position.
        ''' </summary>
        Public Overrides Sub WriteComplex(ByVal aSerializer As RemObjects.SDK.Serializer)
            If aSerializer.RecordStrictOrder Then
                aSerializer.WriteAnsiString("FileName", FileName)
                aSerializer.WriteInt32("Size", Size)
                aSerializer.WriteAnsiString("TypeName", TypeName)
            Else
                aSerializer.WriteAnsiString("FileName", FileName)
                aSerializer.WriteInt32("Size", Size)
                aSerializer.WriteAnsiString("TypeName", TypeName)
            End If
        End Sub
    End Class

    <System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=False)> _
    <RemObjects.SDK.Activator()> _
    Public Class TFileInfo_Activator
        Inherits RemObjects.SDK.TypeActivator

        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Returns an empty instance for the serializer to fill through ReadComplex.
        ''' </summary>
        Public Overrides Function CreateInstance() As Object
            Return New TFileInfo()
        End Function
    End Class

End Namespace
