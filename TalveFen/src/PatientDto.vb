' Wraps a Patient record for editing. Construction copies the record's same-named properties into
' change-notifying fields, and Save validates lengths, copies the values back and saves the
' record. Save's order matters: the internal updates compare against the Patient's stored
' NeedReview, which SetFields then overwrites.
Imports DAL
Imports DAL.Models

Public Class PatientDto
    Inherits NotifyPropertyBaseClass

    Private _firstName As String

    <MaxLength(50)>
    Public Property FirstName As String
        Get
            Return _firstName
        End Get
        Set(value As String)
            SetField(_firstName, value)
        End Set
    End Property

    Private _lastName As String

    <MaxLength(50)>
    Public Property LastName As String
        Get
            Return _lastName
        End Get
        Set(value As String)
            SetField(_lastName, value)
        End Set
    End Property

    Private _knownAs As String

    <MaxLength(50)>
    Public Property KnownAs As String
        Get
            Return _knownAs
        End Get
        Set(value As String)
            SetField(_knownAs, value)
        End Set
    End Property


    Public Function FullName() As String
        Dim fn = If(String.IsNullOrWhiteSpace(KnownAs), FirstName, KnownAs)
        ' When Patient.OverrideLastnamefirstFirstnamelast is set, LastName is passed first.
        ' KnownAs replaces FirstName unless it is null, empty or whitespace.
        Return If(Patient.OverrideLastnamefirstFirstnamelast, MyAppend(LastName, fn, " ", 99999), MyAppend(fn, LastName, " ", 99999))
    End Function


    Private _warning As String

    <MaxLength(100)>
    Public Property Warning As String
        Get
            Return _warning
        End Get
        Set(value As String)
            SetField(_warning, value)
        End Set
    End Property


    Private _patientHook As String

    <MaxLength(100)>
    Public Property PatientHook As String
        Get
            Return _patientHook
        End Get
        Set(value As String)
            SetField(_patientHook, value)
        End Set
    End Property


    Private _babyDueDate As Date

    Public Property BabyDueDate As Date
        Get
            Return _babyDueDate
        End Get
        Set(value As Date)
            SetField(_babyDueDate, value)
        End Set
    End Property

    Private _babyDue As Boolean

    Public Property BabyDue As Boolean
        Get
            Return _babyDue
        End Get
        Set(value As Boolean)
            SetField(_babyDue, value)
        End Set
    End Property

    Private _needReview As Boolean

    Public Property NeedReview As Boolean
        Get
            Return _needReview
        End Get
        Set(value As Boolean)
            SetField(_needReview, value)
        End Set
    End Property

    Public Property Patient As Patient

    Public Sub New(patient As Patient)
        NewFromPatient(patient)
    End Sub

    Private Sub NewFromPatient(patient1 As Patient)
        If patient1 Is Nothing Then Throw New Exception("Patient cannot be null")
        Me.Patient = patient1
        ' Each value is written through the property setters, so SetField raises PropertyChanged
        ' for every value that differs from the field's current value.
        SetFields(Me.Patient, Me) 'set me's properties
    End Sub

    Public Sub New(patientId As Guid)
        ' If GetOneById returns Nothing, the null check in NewFromPatient throws.
        NewFromPatient(ObjectCrud(Of Patient).GetOneById(patientId))
    End Sub

    Public Sub Save()
        '----- apply internal updates -----
        Me.ApplyInternalUpdates()
        ' ValidateMe throws before anything is copied to Patient, so an over-long value leaves the
        ' record unchanged.
        Me.ValidateMe()
        SetFields(Me, Me.Patient) 'set patient properties
        ' The cast needs the Patient instance to be an ObjectCrud(Of Patient). Otherwise
        ' InvalidCastException is thrown.
        DirectCast(Me.Patient, ObjectCrud(Of Patient)).Save(True)
    End Sub

    Private Sub ApplyInternalUpdates()
        ' Patient.NeedReview still holds the stored value at this point. NeedReviewDate is
        ' therefore stamped with server time only when the flag changes from False to True.
        If NeedReview <> Patient.NeedReview AndAlso NeedReview Then
            Patient.NeedReviewDate = MyDateAndTime.GetServerTime
        End If
    End Sub

End Class
