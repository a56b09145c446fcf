' Builds an account group's positions by creating one, uninitialised, per market held by any
' member account. It then initialises each one, all under the host's write lock.
Imports T4.Objects


Public Class PositionListGroup
   Inherits PositionList

   Friend Sub New(poHost As Host, poAccount As Account)
      MyBase.New(poHost, poAccount)
      Init()
   End Sub

   Friend Sub Init()
      Host.EnterWriteLock("PositionListGroup::Init", -1)
      Try
         Dim loAccountGroup As AccountGroup = moAccount
         For Each loGroupMember As GroupMember In loAccountGroup.GroupMembers
            'force the position to be created by calling GetPosition(...)
            For Each loPos As Position In loGroupMember.Account.Positions
               ' Init is deferred to the loop below, so it runs after every member market's
               ' position exists.
               GetPosition(loPos.Market, False)
            Next
         Next
         For Each lo As PositionGroup In Me
            lo.Init()
         Next
      Finally
         Host.ExitLock("PositionListGroup::Init")
      End Try
   End Sub

   Protected Overrides Function CreatePosition(poMarket As Market) As Position
      Return New PositionGroup(Host, moAccount, poMarket)
   End Function

End Class
