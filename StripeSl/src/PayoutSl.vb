' Finds Stripe payouts relative to a payout id or a date for one account's Config. GetFirst pages
' through the whole list once to find the oldest payout and keeps it. The date lookup caches each
' answer by UTC date for the life of the instance.
Imports DAL
Imports Stripe

Public Class PayoutSl
  Private _firstPo As Stripe.Payout
  Private ReadOnly _sc As Config
  Private ReadOnly _nextAfterCache As List(Of PayoutCacheItem) = New List(Of PayoutCacheItem)

  Public Sub New(sc As Config)
    _sc = sc
  End Sub

  Public Sub New(ba As DAL.Models.BankAccount)
    _sc = New Config(ba)
  End Sub

  Private Class PayoutCacheItem
    Public Property NextAfterDate As Date
    Public Property Payout As Stripe.Payout

    Public Sub New(nextAfterDate As Date, po As Stripe.Payout)
      Me.NextAfterDate = nextAfterDate
      Me.Payout = po
    End Sub
  End Class

  Public Function GetFirst() As Stripe.Payout
    If _firstPo Is Nothing Then
      Dim oneDRO = New DateRangeOptions() With {.LessThan = DateTime.UtcNow}
      Dim myOptions = New PayoutListOptions() With {
          .Limit = 100,
          .Created = oneDRO
      }
      Dim ps As Stripe.PayoutService = New Stripe.PayoutService()
      Dim p = ps.List(myOptions, _sc.RequestOptions())

      myOptions.Created = Nothing
      ' Stripe lists newest first, so the last item of the final page is the oldest payout.
      While p.HasMore
        myOptions.StartingAfter = p.Last.Id
        p = ps.List(myOptions, _sc.RequestOptions())
      End While

      _firstPo = p.LastOrDefault()
    End If

    Return _firstPo
  End Function

  Public Function GetNextAfter(id As String) As Stripe.Payout
    Dim options = New PayoutListOptions() With {
        .Limit = 1,
        .EndingBefore = id
    }
    Dim ps As Stripe.PayoutService = New Stripe.PayoutService()
    Dim p = ps.List(options, _sc.RequestOptions())

    Return If(p.Count = 0, Nothing, p(0))
  End Function

  Public Function GetNextAfter(d As Date) As Stripe.Payout
    ' Future dates return Nothing uncached. Otherwise the newest payout created up to a day after
    ' d is found, and the answer is the payout after it, or the oldest payout if none; Nothing
    ' answers are cached too.
    If d > Now Then Return Nothing
    Dim createdUtc = d.ToUniversalTime
    Dim pci = _nextAfterCache.FirstOrDefault(Function(item) item.NextAfterDate = createdUtc)
    If pci Is Nothing Then
      Dim oneDRO = New DateRangeOptions() With {.LessThanOrEqual = createdUtc.AddDays(1)}
      Dim myOptions = New PayoutListOptions() With {
          .Limit = 1,
          .Created = oneDRO
      }
      Dim ps As Stripe.PayoutService = New Stripe.PayoutService()
      Dim r = ps.List(myOptions, _sc.RequestOptions())

      Dim po = If(r.Count = 0, GetFirst(), GetNextAfter(r.First.Id))
      pci = New PayoutCacheItem(createdUtc, po)
      _nextAfterCache.Add(pci)
    End If

    Return pci.Payout
  End Function

  Public Function GetDataFrameEnd(created As Date) As Date
    Return MyDateAndTime.ToUtcStartOfDay(created)
  End Function
End Class
