' Abstract base for business objects that adds loading from a DataRow and saving to and loading
' from XML files on top of validation. SetProperties and DeserializeFromXml both end by setting
' EntityState to Unchanged, so a freshly loaded object reports no pending edits.
Imports System.Data
Imports System.Reflection
Imports System.Xml.Serialization
Imports System.IO
Namespace BusinessObjectLayer.BusinessObjects
    Public MustInherit Class BOBase
        Inherits Framework.ValidationFramework.Validation.ValidatableObject(Of BOBase)
        Private _IsDeleteable As Boolean = True

        'This has been added to prevent unwanted updates to BO State 
        'while Populating data in BO's in general (Fetch).
        Dim _LoadingBO As Boolean

        <XmlIgnore()>
        Public Overridable Property IsDeleteable As Boolean
            Get
                Return Me._IsDeleteable
            End Get
            Protected Set(value As Boolean)
                If value <> Me._IsDeleteable Then
                    Me._IsDeleteable = value
                End If
            End Set
        End Property

        Protected Property LoadingBO As Boolean
            Get
                Return _LoadingBO
            End Get
            Set(value As Boolean)
                _LoadingBO = value
            End Set
        End Property

        ''' <summary>
        ''' Copies each column whose name matches a public property of the runtime type; properties
        ''' without a column are skipped, and DBNull cells leave the property's current value in
        ''' place.
        ''' </summary>
        Protected Sub SetProperties(row As DataRow)

            Dim properties() As PropertyInfo = Me.GetType().GetProperties()
            For Each pInfo As PropertyInfo In properties
                If (row.Table.Columns.IndexOf(pInfo.Name) <> -1) Then
                    If (Not row(pInfo.Name) Is DBNull.Value) Then
                        pInfo.SetValue(Me, row(pInfo.Name), Nothing)
                    End If

                    'this is important else before applied the property, the row will be changed and thus in an edt state.
                    Me.EntityState = EntityStateEnum.Unchanged
                End If

            Next

        End Sub

        ''' <summary>
        ''' The runtime type is serialized, so derived-class properties are written, except those
        ''' marked XmlIgnore such as IsDeleteable; FileMode.Create overwrites an existing file.
        ''' </summary>
        Public Sub SerializeToXml(fullSerializationPath As String)
            Dim serializer As New System.Xml.Serialization.XmlSerializer(Me.GetType())
            Using w = New FileStream(fullSerializationPath, FileMode.Create)
                serializer.Serialize(w, Me)
            End Using
        End Sub

        ''' <summary>
        ''' The file must exist for FileMode.Open, and targetType must derive from BOBase or the
        ''' DirectCast throws.
        ''' </summary>
        Public Shared Function DeserializeFromXml(fullDeserializationPath As String, targetType As Type) As BOBase
            Dim deserializer As New System.Xml.Serialization.XmlSerializer(targetType)
            Dim bo As BOBase
            Using r = New FileStream(fullDeserializationPath, FileMode.Open)
                bo = DirectCast(deserializer.Deserialize(r), BOBase)
            End Using
            ' Reset after Deserialize has run the property setters, so the result reads as
            ' unchanged.
            bo.EntityState = EntityStateEnum.Unchanged
            Return bo
        End Function

    End Class
End Namespace
