' Two bindable records describe external references and raster images found in a drawing, each
' carrying a display name, a full file path and a preview bitmap. Every property setter stores its
' value first and then raises PropertyChanged with the property's name, so a bound view shows the
' new value after any assignment. The two types differ only in identity: xref records compare by
' XrefName, image records by FullName.
Imports System.ComponentModel
Imports System.Windows.Media.Imaging
Public Class XrefObjectDatas
    Implements IEquatable(Of XrefObjectDatas)
    Implements INotifyPropertyChanged

    Private n_Xref As String
    Private n_fullName As String
    Private n_bitmap As BitmapImage
    Public Property XrefName As String
        Get
            Return n_Xref
        End Get
        Set(value As String)
            n_Xref = value
            ' The name string must match the property name exactly, or a view bound to XrefName
            ' will not refresh.
            NotifyPropertyChanged("XrefName")
        End Set
    End Property
    Public Property FullName As String
        Get
            Return n_fullName
        End Get
        Set(value As String)
            n_fullName = value
            NotifyPropertyChanged("FullName")
        End Set
    End Property
    Public Property BitMap As BitmapImage
        Get
            Return n_bitmap
        End Get
        Set(value As BitmapImage)
            n_bitmap = value
            NotifyPropertyChanged("BitMap")
        End Set
    End Property
    ''' <summary>
    ''' Equality ignores FullName and BitMap, so two xrefs with the same name but different paths or
    ''' previews count as equal.
    ''' </summary>
    Public Overloads Function Equals(other As XrefObjectDatas) As Boolean Implements IEquatable(Of XrefObjectDatas).Equals
        Return XrefName = other.XrefName
    End Function
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Private Sub NotifyPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
End Class


Public Class ImageObjectDatas
    Implements IEquatable(Of ImageObjectDatas)
    Implements INotifyPropertyChanged

    Private n_Image As String
    Private n_fullName As String
    Private n_bitmap As BitmapImage
    Public Property ImageName As String
        Get
            Return n_Image
        End Get
        Set(value As String)
            n_Image = value
            NotifyPropertyChanged("ImageName")
        End Set
    End Property
    Public Property FullName As String
        Get
            Return n_fullName
        End Get
        Set(value As String)
            n_fullName = value
            NotifyPropertyChanged("FullName")
        End Set
    End Property
    Public Property BitMap As BitmapImage
        Get
            Return n_bitmap
        End Get
        Set(value As BitmapImage)
            n_bitmap = value
            NotifyPropertyChanged("BitMap")
        End Set
    End Property
    ''' <summary>
    ''' Image identity rests on the full path, so two images sharing a file name in different
    ''' folders stay distinct.
    ''' </summary>
    Public Overloads Function Equals(other As ImageObjectDatas) As Boolean Implements IEquatable(Of ImageObjectDatas).Equals
        Return FullName = other.FullName
    End Function
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' RaiseEvent does nothing when no handler is attached, so setters can run before any view has
    ''' subscribed.
    ''' </summary>
    Private Sub NotifyPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
End Class
