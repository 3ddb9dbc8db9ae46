Imports System.ComponentModel


''' <summary>
''' Tracks one video download for display. Every public setter raises PropertyChanged with the
''' matching property name.
''' </summary>
Public Class VideoDownloadViewModel
    Implements IBaseDownloadViewModel, INotifyPropertyChanged
    ''' <summary>
    ''' Holds the state of one video download for display: file name, completion and error flags,
    ''' progress and size. Each value lives in a private backing property and is published through
    ''' this event. FileName, IsComplete and IsError implement the interface members directly. Code
    ''' that works through IBaseDownloadViewModel therefore shares the same storage. Setters notify
    ''' on every assignment, even when the value is unchanged.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' The interface's ID maps to this private backing property. Setting ID through
    ''' IBaseDownloadViewModel therefore raises no PropertyChanged.
    ''' </summary>
    Private Property _ID As Integer Implements IBaseDownloadViewModel.ID
    ''' <summary>
    ''' ID shares _ID with the interface member, so this getter returns a value set through either
    ''' path.
    ''' </summary>
    Public Property ID As Integer
        Set(value As Integer)
            _ID = value
            ' The event fires after the store, so a handler that reads ID already sees the new
            ' value.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ID"))
        End Set
        Get
            Return _ID
        End Get
    End Property

    Private Property _FileName As String
    Public Property FileName As String Implements IBaseDownloadViewModel.FileName
        Set(value As String)
            _FileName = value
            ' The name passed here must match the property name exactly, or bound views will not
            ' refresh.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("FileName"))
        End Set
        Get
            Return _FileName
        End Get
    End Property

    Private Property _IsComplete As Boolean
    Public Property IsComplete As Boolean Implements IBaseDownloadViewModel.IsComplete
        Set(value As Boolean)
            _IsComplete = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IsComplete"))
        End Set
        Get
            Return _IsComplete
        End Get
    End Property


    Private Property _IsError As Boolean
    Public Property IsError As Boolean Implements IBaseDownloadViewModel.IsError
        Set(value As Boolean)
            _IsError = value
            ' IsError and IsComplete are kept separately, so setting one never clears the other.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IsError"))
        End Set
        Get
            Return _IsError
        End Get
    End Property

    Private Property _ProgressValue As Double
    ''' <summary>
    ''' ProgressValue and FileSize are not part of IBaseDownloadViewModel.
    ''' </summary>
    Public Property ProgressValue As Double
        Set(value As Double)
            _ProgressValue = value
            ' No range is enforced, so the value is stored on whatever scale the caller uses.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ProgressValue"))
        End Set
        Get
            Return _ProgressValue
        End Get
    End Property

    Private Property _FileSize As Double
    Public Property FileSize As Double
        Set(value As Double)
            _FileSize = value
            ' The unit of FileSize is not fixed here; it is stored exactly as given.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("FileSize"))
        End Set
        Get
            Return _FileSize
        End Get
    End Property

End Class
