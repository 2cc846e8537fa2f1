#Region " Imports "

Imports System.ComponentModel
Imports System.Xml.Serialization
Imports System.Runtime.InteropServices
Imports System.Runtime.Serialization
Imports System.Text

#End Region

''' <summary>
''' Base class for business entities implementing the IDataErrorInfo interface.
''' </summary>
<ComVisible(False)>
<ClassInterface(ClassInterfaceType.None)>
<ComDefaultInterface(GetType(IDataErrorInfo))>
<Serializable()>
Public MustInherit Class DataErrorInfo
    Implements IDataErrorInfo

#Region " Overridable Validating "

    ''' <summary>
    ''' Override this method, if you have own validations.
    ''' </summary>
    ''' <returns>true or false at the end of Validating process</returns>
    ''' <remarks></remarks>
    Protected MustOverride Function Validating() As Boolean

#End Region

#Region " Fields "

    ''' <summary>
    ''' Holds the duplicate property name with error data (DataErrorInfo).
    ''' </summary>
    <NonSerialized>
    Private errInfoByColumns As New Dictionary(Of String, String)

    ''' <summary>
    ''' Holds the specified error messages from "SetColumnError" and "SetError".
    ''' </summary>
    <NonSerialized>
    Private errMsgDictonary As New ErrorMsgDictionary

    ''' <summary>
    ''' TypeDescriptor is given the runtime type, so this describes the derived class's
    ''' properties. SetColumnError and ClearColumnError look names up here.
    ''' </summary>
    <NonSerialized>
    Private prps As PropertyDescriptorCollection = TypeDescriptor.GetProperties(Me.GetType)

#End Region

#Region " Constructor "

    ''' <summary>
    ''' Protected, so only derived classes construct it. The field initializers above run here
    ''' for the derived type.
    ''' </summary>
    Protected Sub New()

    End Sub

    <OnDeserialized>
    Private Sub InitNonSerializedFields(context As StreamingContext)
        errInfoByColumns = New Dictionary(Of String, String)
        errMsgDictonary = New ErrorMsgDictionary
        prps = TypeDescriptor.GetProperties(Me.GetType)
    End Sub

#End Region

#Region " Methods "

    ''' <summary>
    ''' Used validating logic for specific properties in overridden Validating method.
    ''' </summary>
    ''' <param name="message">error text (e.g. Nachname darf nicht leer sein!)</param>
    ''' <param name="propertyName">Name of the property</param>
    ''' <remarks></remarks>
    Protected Sub SetColumnError(message As String, propertyName As String)
        ' The indexer reads messages by this exact spelling, while the property lookup below
        ' ignores case. "name" finds the property Name, but errors stored under "name" are
        ' only returned by Item("name").
        If message Is Nothing OrElse String.IsNullOrEmpty(message) Then Throw New ArgumentException("""message"" darf nicht leer sein!", NameOf(message))
        If propertyName Is Nothing OrElse String.IsNullOrEmpty(propertyName) Then Throw New ArgumentException("""propertyName"" darf nicht leer sein!", NameOf(propertyName))

        Dim prop As PropertyDescriptor = prps.Find(propertyName, True)

        If prop IsNot Nothing Then
            ' There is one entry per property under this key, so a second SetColumnError for
            ' the same property replaces its message.
            Dim fn As String = prop.GetFullName()
            If errMsgDictonary.ContainsKey(fn) Then
                errMsgDictonary(fn) = New ErrorMsg(Me.GetType, prop, message)
            Else
                errMsgDictonary.Add(fn, New ErrorMsg(Me.GetType, prop, message))
            End If
        Else
            ' An unknown property throws before errInfoByColumns is touched, so neither store
            ' changes.
            Throw New InvalidOperationException(String.Format("Die Eigenschaft ""{0}"" konnte nicht gefunden werden.", propertyName))
        End If

        ' Fuer die Property 

        If Not errInfoByColumns.ContainsKey(propertyName) Then
            errInfoByColumns.Add(propertyName, message)
        Else
            errInfoByColumns(propertyName) = message
        End If
    End Sub

    ''' <summary>
    ''' Set a single error to clear over next ClearErrors method.
    ''' </summary>
    ''' <param name="message">error text (e.g. Kein Login ausgeführt!)</param>
    ''' <remarks></remarks>
    Protected Sub SetError(message As String)
        If message Is Nothing OrElse String.IsNullOrEmpty(message) Then Throw New ArgumentException("""message"" darf nicht leer sein!", NameOf(message))

        ' The type name is the key for the object-level error, so only one such message is
        ' kept. A later SetError replaces it.
        Dim fn As String = Me.GetType.FullName

        If errMsgDictonary.ContainsKey(fn) Then
            errMsgDictonary(fn) = New ErrorMsg(Me.GetType, Nothing, message)
        Else
            errMsgDictonary.Add(fn, New ErrorMsg(Me.GetType, Nothing, message))
        End If

        errInfo = message
    End Sub

    ''' <summary>
    ''' Clear errors in base class. (Use this method in overridden validating method)
    ''' </summary>
    ''' <remarks></remarks>
    Protected Sub ClearErrors()
        errInfo = ""
        errInfoByColumns.Clear()
        errMsgDictonary.Clear()
    End Sub

    ''' <summary>
    ''' Clears the error for a column, if you used the "SetColumnError(,)" method.
    ''' </summary>
    ''' <param name="propertyName">Name of the property</param>
    ''' <remarks></remarks>
    Protected Sub ClearColumnError(propertyName As String)
        If propertyName Is Nothing OrElse String.IsNullOrEmpty(propertyName) Then Throw New ArgumentException("""propertyName"" darf nicht leer sein!", NameOf(propertyName))

        Dim prop As PropertyDescriptor = prps.Find(propertyName, True)

        If prop IsNot Nothing Then
            Dim fn As String = prop.GetFullName()
            If errMsgDictonary.ContainsKey(fn) Then
                errMsgDictonary.Remove(fn)
            End If
        End If

        ' Unlike SetColumnError, an unknown property name does not throw here. Only the stored
        ' message, if any, is removed.
        If errInfoByColumns.ContainsKey(propertyName) Then
            errInfoByColumns.Remove(propertyName)
        End If
    End Sub

    ''' <summary>
    ''' Clears the error for a generic error has set 
    ''' with the set error method.
    ''' </summary>
    ''' <remarks></remarks>
    Protected Sub ClearError()
        Dim fn As String = Me.GetType.FullName

        If errMsgDictonary.ContainsKey(fn) Then
            errMsgDictonary.Remove(fn)
        End If

        errInfo = ""
    End Sub

    ''' <summary>
    ''' Loads of errors together.
    ''' </summary>
    ''' <returns>When validating is true at the end, no errors in the dictionary so you get empty string here</returns>
    ''' <remarks></remarks>
    Private Function GetErrorText() As String
        ' Every read starts from empty stores and reruns Validating, so the text reflects
        ' current values. The Boolean that Validating returns is ignored; only the messages it
        ' sets count.
        ClearErrors()
        Validating()

        ' Fehlermeldungen zusammensuchen... 

        Dim builder As New StringBuilder()
        builder.Append(errInfo)

        If Not String.IsNullOrWhiteSpace(errInfo) Then
            builder.AppendLine()
        End If

        ' Messages are joined with line breaks and no break follows the last one. With an
        ' object error "A" and column messages "B" and "C", the result is "A", break, "B",
        ' break, "C".
        For i As Integer = 0 To errInfoByColumns.Count - 1
            If errInfoByColumns.Values(i) <> "" Then
                builder.Append(errInfoByColumns.Values(i))
                If i <> errInfoByColumns.Count - 1 Then builder.AppendLine()
            End If
        Next

        Return builder.ToString()
    End Function

#End Region

#Region " IDateErrorInfo Members "

    ''' <summary>
    ''' Loads of errors together.
    ''' </summary>
    ''' <value>When validating is true at the end, no errors in the dictionary so you get empty string here</value>
    ''' <returns>only errors</returns>
    ''' <remarks></remarks>
    <Browsable(False)>
    <XmlIgnore()>
    Public ReadOnly Property [Error] As String Implements IDataErrorInfo.Error
        Get
            Return GetErrorText()
        End Get
    End Property

    ''' <summary>
    ''' Returns the text for individual column errors.
    ''' </summary>
    ''' <param name="propertyName">Name of the property</param>
    ''' <value>When validating is true at the end, no errors in the dictionary so you get empty string here</value>
    ''' <returns>only errors</returns>
    ''' <remarks></remarks>
    <Browsable(False)>
    <XmlIgnore()>
    Default Public ReadOnly Property Item(ByVal propertyName As String) As String Implements IDataErrorInfo.Item
        Get
            ' Validating runs again on each call, so a grid asking for each of its columns
            ' runs it once per column.
            ClearErrors()
            Validating()

            ' An empty string, never Nothing, means no error for that property.
            If errInfoByColumns.Count <= 0 Then Return ""
            If Not errInfoByColumns.ContainsKey(propertyName) Then Return ""
            Return errInfoByColumns(propertyName)
        End Get
    End Property

#End Region

#Region " Property "

    ''' <summary>
    ''' This is the live dictionary. Its contents are rebuilt whenever Error, the indexer or
    ''' HasErrors reruns Validating.
    ''' </summary>
    <XmlIgnore()>
    <Browsable(False)>
    <[ReadOnly](True)>
    Public ReadOnly Property ErrorMsgs As ErrorMsgDictionary
        Get
            Return errMsgDictonary
        End Get
    End Property

    ''' <summary>
    ''' Holds the error information from the overridden IDataErrorInfo.Error property.
    ''' </summary>
    ''' <remarks></remarks>
    Private errInfo As String = ""

    <XmlIgnore()>
    <Browsable(False)>
    <[ReadOnly](True)>
    Public ReadOnly Property HasErrors As Boolean
        Get
            ' Each read of Error reruns Validating, so this check runs it twice.
            If Me.Error Is Nothing OrElse String.IsNullOrWhiteSpace(Me.Error) Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property

#End Region

End Class
