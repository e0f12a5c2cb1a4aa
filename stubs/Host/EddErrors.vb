' Stand-in for the host's error codes and code lists (EarthSoft.EDP.EddErrors, EddError).
Imports System.Collections.Generic
Imports System.Linq

Namespace EDP

    Public Enum EddErrors
        ERR1 = 1
        ERR2 = 2
        ERR3 = 3
        ERR4 = 4
        ERR5 = 5
        ERR6 = 6
        ERR7 = 7
        ERR8 = 8
        ERR9 = 9
        ERR10 = 10
        ERR11 = 11
        ERR12 = 12
        ERR13 = 13
        ERR14 = 14
        ERR15 = 15
        ERR16 = 16
        ERR17 = 17
        ERR18 = 18
        ERR19 = 19
        ERR20 = 20
        ERR21 = 21
        ERR22 = 22
        ERR23 = 23
        ERR24 = 24
        ERR25 = 25
        ERR26 = 26
        ERR27 = 27
        ERR28 = 28
        ERR29 = 29
        ERR30 = 30
        ERR31 = 31
        ERR32 = 32
        ERR33 = 33
        ERR34 = 34
        ERR35 = 35
        ERR36 = 36
        ERR37 = 37
        ERR38 = 38
        ERR39 = 39
        ERR40 = 40
        ERR41 = 41
        ERR42 = 42
        ERR43 = 43
        ERR44 = 44
        ERR45 = 45
        ERR46 = 46
        ERR47 = 47
        ERR48 = 48
        ERR49 = 49
        ERR50 = 50
        ERR51 = 51
        ERR52 = 52
        ERR53 = 53
        ERR54 = 54
        ERR55 = 55
        ERR56 = 56
        ERR57 = 57
        ERR58 = 58
        ERR59 = 59
        ERR60 = 60
        ERR61 = 61
        ERR62 = 62
        ERR63 = 63
        ERR64 = 64
        ERR65 = 65
        ERR66 = 66
        ERR67 = 67
        ERR68 = 68
        ERR69 = 69
        ERR70 = 70
        ERR71 = 71
        ERR72 = 72
        ERR73 = 73
        ERR74 = 74
        ERR75 = 75
        ERR76 = 76
        ERR77 = 77
        ERR78 = 78
        ERR79 = 79
        ERR80 = 80
        ERR81 = 81
        ERR82 = 82
        ERR83 = 83
        ERR04 = 4
        ERR05 = 5
        ERR06 = 6
        ERR09 = 9
        Pattern13 = 13
        Pattern15 = 15
        Pattern52 = 52
        Pattern53 = 53
        Pattern54 = 54
        Pattern66 = 66
        Pattern69 = 69
    End Enum

    ''' <summary>
    ''' A list of error codes as the host writes it into RowError and ColumnError ("66,69"), with a
    ''' status for each code.
    ''' </summary>
    Public Class EddError
        Public Enum ErrorStatus
            ErrError
            ErrIgnored
        End Enum

        Private Shared ReadOnly StandardTexts As New Dictionary(Of Integer, String) From {
            {64, "Value is not a valid number."}, {65, "Record must have a related record."},
            {66, "Value is required."}, {67, "Value is too long."}, {68, "Value is not a valid date."},
            {69, "Value is not in the lookup list."}, {70, "Value is out of range."},
            {71, "Duplicate primary key."}, {72, "Value is not a valid integer."},
            {73, "Parent record is missing."}, {74, "Value does not match the pattern."},
            {75, "Value must be unique."}, {76, "Value is not a valid time."}}

        Private ReadOnly _codes As New List(Of Integer)
        Private ReadOnly _status As New Dictionary(Of Integer, ErrorStatus)

        Public Sub SetStatus(err As EddErrors, status As ErrorStatus)
            _status(err) = status
        End Sub

        Public Function GetStatus(err As EddErrors) As ErrorStatus
            Return If(_status.ContainsKey(err), _status(err), ErrorStatus.ErrError)
        End Function

        Public Function Message(err As EddErrors) As String
            Return If(StandardTexts.ContainsKey(err), StandardTexts(err), String.Format("Error {0}.", CInt(err)))
        End Function

        Public Sub Parse(text As String)
            _codes.Clear()
            For Each part As String In If(text, "").Split(","c)
                Dim code As Integer
                If Integer.TryParse(part.Trim, code) AndAlso Not _codes.Contains(code) Then _codes.Add(code)
            Next
        End Sub

        Public Function Check(err As EddErrors) As Boolean
            Return _codes.Contains(err)
        End Function

        Public Sub Add(err As EddErrors)
            If Not _codes.Contains(err) Then _codes.Add(err)
        End Sub

        Public Sub Remove(err As EddErrors)
            _codes.Remove(err)
        End Sub

        Public Overrides Function ToString() As String
            Return String.Join(",", _codes)
        End Function

        ''' <summary>The code list text with err added or removed.</summary>
        Public Shared Function Edit(text As String, err As EddErrors, add As Boolean) As String
            Dim list As New EddError
            list.Parse(text)
            If add Then list.Add(err) Else list.Remove(err)
            Return list.ToString
        End Function

        Public Shared Function Codes(text As String) As EddErrors()
            Dim list As New EddError
            list.Parse(text)
            Return list._codes.Select(Function(c) CType(c, EddErrors)).ToArray
        End Function
    End Class

End Namespace
