Option Strict On
Option Explicit On

Imports BrisaNix.Core.Models

Namespace Monitoring

    ''' <summary>
    ''' Pure decision core of live follow-up: pick "the race whose deadline is imminent" out of the
    ''' known race facts. Kept drive-agnostic — the I/O (cached status read, video control) lives in
    ''' the GUI; this module only selects, so it is unit-testable and reusable from other surfaces.
    ''' </summary>
    Public Module LiveFollow

        ''' <summary>One race's approx. duration, deadline→end (default 10 min).</summary>
        Public ReadOnly RaceTime As TimeSpan = TimeSpan.FromMinutes(10)

        ''' <summary>Among the non-cancelled races in `races` whose deadline has arrived: the latest one, and the
        ''' latest one at a different venue.</summary>
        ''' <returns>(Current, NextRace). Items are Nothing when the subject does not exist
        ''' (Current = Nothing → stop; NextRace = Nothing when no other venue qualifies).</returns>
        Public Function Plan(races As IEnumerable(Of RaceInfo), now As Date) As (Current As RaceInfo, NextRace As RaceInfo)
            ' A deadline equal to now already counts as arrived. Equal deadlines are broken by the
            ' higher place code, then the higher race number, so the choice is repeatable.
            Dim active = races.Where(Function(r) r.Status <> RaceSaleStatus.Cancelled AndAlso r.Deadline <= now) _
                              .OrderByDescending(Function(r) r.Deadline).ThenByDescending(Function(r) r.Key.PlaceCode).ThenByDescending(Function(r) r.Key.RaceNo).ToList()
            Dim current As RaceInfo = active.FirstOrDefault()
            Dim nxt As RaceInfo = Nothing
            If current IsNot Nothing Then
                ' Races at the current venue are skipped, so NextRace is the most recent race
                ' elsewhere.
                nxt = active.FirstOrDefault(Function(r) r.Key.PlaceCode <> current.Key.PlaceCode)
            End If
            Return (current, nxt)
        End Function

        ''' <summary>"This venue's current race": the latest non-cancelled race of `placeCode` whose deadline has
        ''' arrived, else the venue's first race of the day.</summary>
        Public Function CurrentRace(races As IEnumerable(Of RaceInfo), placeCode As Integer, now As Date) As RaceInfo
            Dim all = races.Where(Function(r) r.Key.PlaceCode = placeCode AndAlso r.Status <> RaceSaleStatus.Cancelled) _
                           .OrderBy(Function(r) r.Deadline).ThenBy(Function(r) r.Key.RaceNo).ToList()
            ' Before the first deadline this falls back to the earliest race. It returns Nothing
            ' only when the venue has no non-cancelled race.
            Return If(all.LastOrDefault(Function(r) r.Deadline <= now), all.FirstOrDefault())
        End Function

    End Module

End Namespace
