' Describes one import definition: its name, import type, template flag, file type, source table
' or path, delimiter, rows to skip, and the period and flow settings. Values come from a reader
' row, or stay at their defaults when no reader is given, and every property can then be changed.
' Clone gives callers an editable copy, so changing that copy leaves the cached instance
' untouched.
Imports Jalvedor.Database
Imports System.Data
Imports ADODB
Imports IDEP.Objects
Imports IDEP.Context
Imports Database
Imports IDEP
Imports FileSystem
Imports EH

Namespace IDEP.CacheObjects

    ''' <summary>
    ''' Every property is read-write, unlike most other cache objects here, so instances can be
    ''' built up or edited after loading.
    ''' </summary>
    Public Class ImportDefinitionCacheObject
        Implements ICloneable

#Region " Constructors / factory methods "
        ''' <summary>
        ''' Factory that returns the new instance typed as Object; it simply forwards the reader to
        ''' the public constructor.
        ''' </summary>
        Public Shared Function CreateImportDefinitionCacheObject(ByVal reader As PritalorDataReader) As Object
            Return New ImportDefinitionCacheObject(reader)
        End Function

        ''' <summary>
        ''' Passing Nothing produces an empty definition: strings stay Nothing, booleans False,
        ''' RowsToSkip 0, and both enums hold their zero value.
        ''' </summary>
        Public Sub New(ByVal myReader As PritalorDataReader)
            If Not (myReader Is Nothing) Then
                With myReader
                    Me._importName = .GetString(0)
                    ' The import type is stored as text and parsed by name through
                    ' Strings.Utility.StringToEnum, then cast to ImportType. File type at column 4
                    ' is handled the same way.
                    Me._importType = CType(Strings.Utility.StringToEnum(GetType(ImportType), .GetString(1)), ImportType)
                    Me._isTemplate = .GetBoolean(2)
                    Me._containsPsiGC = .GetBoolean(3)
                    Me._fileType = CType(Strings.Utility.StringToEnum(GetType(FileType), .GetString(4)), FileType)
                    Me._tableName = .GetString(5)
                    Me._pathName = .GetString(6)
                    Me._description = .GetString(7)
                    ' The delimiter column is read only for text files. For any other file type,
                    ' Delimiter stays Nothing even if column 8 holds a value.
                    If Me._fileType = FileType.Text Then
                        Dim temp As String = .GetString(8)
                        ' A null or empty delimiter column also leaves Delimiter as Nothing.
                        If Not (temp Is Nothing OrElse temp.Length = 0) Then
                            ' Every uppercase "T" becomes a tab character. So "T" gives a tab, ";"
                            ' stays ";", and "T;" gives a tab followed by ";".
                            _delimiter = temp.Replace("T", vbTab)
                        End If
                    End If
                    ' Column 9 is read as a 16-bit integer, which matches the Int16 type of
                    ' RowsToSkip.
                    Me._rowsToSkip = .GetInt16(9)
                    Me._replaceCorrectDuplicates = .GetBoolean(10)
                    Me._psi = .GetString(11)
                    Me._returnPeriod = .GetString(12)
                    Me._returnPeriodFormat = .GetString(13)
                    Me._returnFlow = .GetString(14)
                    Me._returnFlowFormat = .GetString(15)
                End With
            End If
        End Sub
#End Region

#Region " ICloneable "
        ''' <summary>
        ''' MemberwiseClone makes a shallow copy. Every field is a string, enum, Boolean or Int16,
        ''' so the copy shares no mutable state and can be edited freely.
        ''' </summary>
        Public Function Clone() As System.Object Implements System.ICloneable.Clone
            Return MemberwiseClone()
        End Function
#End Region

#Region " Properties "
        Private _importName As String
        Public Property ImportName() As String
            Get
                Return Me._importName
            End Get
            Set(ByVal value As String)
                Me._importName = value
            End Set
        End Property

        Private _importType As ImportType
        Public Property ImportType() As ImportType
            Get
                Return Me._importType
            End Get
            Set(ByVal value As ImportType)
                Me._importType = value
            End Set
        End Property
        ''' <summary>
        ''' Must be True to be a template (upload file), False to be a schema definition (for import from Database/Excel file)
        ''' </summary>
        Private _isTemplate As Boolean
        Public Property IsTemplate() As Boolean
            Get
                Return Me._isTemplate
            End Get
            Set(ByVal value As Boolean)
                Me._isTemplate = value
            End Set
        End Property

        Private _containsPsiGC As Boolean
        Public Property ContainsPsiGC() As Boolean
            Get
                Return Me._containsPsiGC
            End Get
            Set(ByVal value As Boolean)
                Me._containsPsiGC = value
            End Set
        End Property

        Private _fileType As FileType
        Public Property FileType() As FileType
            Get
                Return Me._fileType
            End Get
            Set(ByVal value As FileType)
                Me._fileType = value
            End Set
        End Property

        Private _tableName As String
        Public Property TableName() As String
            Get
                Return Me._tableName
            End Get
            Set(ByVal value As String)
                Me._tableName = value
            End Set
        End Property

        Private _pathName As String
        Public Property PathName() As String
            Get
                Return Me._pathName
            End Get
            Set(ByVal value As String)
                Me._pathName = value
            End Set
        End Property

        Private _description As String
        Public Property Description() As String
            Get
                Return Me._description
            End Get
            Set(ByVal value As String)
                Me._description = value
            End Set
        End Property

        ''' <summary>
        ''' For text files this holds the delimiter after "T" has been turned into a tab; otherwise
        ''' it holds whatever a caller assigns.
        ''' </summary>
        Private _delimiter As String
        Public Property Delimiter() As String
            Get
                Return Me._delimiter
            End Get
            Set(ByVal value As String)
                Me._delimiter = value
            End Set
        End Property

        Private _rowsToSkip As Int16
        Public Property RowsToSkip() As Int16
            Get
                Return Me._rowsToSkip
            End Get
            Set(ByVal value As Int16)
                Me._rowsToSkip = value
            End Set
        End Property

        Private _replaceCorrectDuplicates As Boolean
        Public Property ReplaceCorrectDuplicates() As Boolean
            Get
                Return Me._replaceCorrectDuplicates
            End Get
            Set(ByVal value As Boolean)
                Me._replaceCorrectDuplicates = value
            End Set
        End Property

        Private _psi As String
        Public Property Psi() As String
            Get
                Return Me._psi
            End Get
            Set(ByVal value As String)
                Me._psi = value
            End Set
        End Property

        Private _returnPeriod As String
        Public Property ReturnPeriod() As String
            Get
                Return Me._returnPeriod
            End Get
            Set(ByVal value As String)
                Me._returnPeriod = value
            End Set
        End Property

        Private _returnPeriodFormat As String
        Public Property ReturnPeriodFormat() As String
            Get
                Return Me._returnPeriodFormat
            End Get
            Set(ByVal value As String)
                Me._returnPeriodFormat = value
            End Set
        End Property

        Private _returnFlow As String
        Public Property ReturnFlow() As String
            Get
                Return Me._returnFlow
            End Get
            Set(ByVal value As String)
                Me._returnFlow = value
            End Set
        End Property

        Private _returnFlowFormat As String
        Public Property ReturnFlowFormat() As String
            Get
                Return Me._returnFlowFormat
            End Get
            Set(ByVal value As String)
                Me._returnFlowFormat = value
            End Set
        End Property

#End Region

    End Class


End Namespace
