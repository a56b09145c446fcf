using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using ExcelDna.Integration.Rtd;
using DALLEDEX.Messages;

namespace T4RTDExcelDNA
{
	/// <summary>
	/// Keeps one Account per account number and a flat map of accepted topics by ID. Each account's
	/// TopicUpdate is forwarded to this class's own listeners.
	/// </summary>
	internal class AccountData
	{
		public event EventHandler<TopicUpdateEventArgs>? TopicUpdate;

		public RtdServer RTDServer
		{
			get { return moRTDServer; }
		}

		public ConcurrentDictionary<string, Account> Accounts
		{
			get { return moAccounts; }
		}


		#region "Data Elements"
		private RtdServer moRTDServer;

		/// <summary>
		/// Holds only topics an account accepted. Adding an ID again replaces the earlier entry.
		/// </summary>
		private Dictionary<int, Topic> moTopicsByID = new();
		private ConcurrentDictionary<string, Account> moAccounts = new();
		#endregion "Data Elements"

		#region "Constructor"
		internal AccountData(RtdServer rtdserver)
		{
			moRTDServer = rtdserver;
		}
		#endregion "Constructor"

		#region "Private methods"
		/// <summary>Remove the given topic ID</summary>
		/// <param name="topicid">Topic ID to remove</param>
		/// <returns>True if we found the topicid</returns>
		private bool RemoveTopic(int topicid)
		{
			bool removed = false;

			if (moTopicsByID.TryGetValue(topicid, out Topic? topic))
			{
				moTopicsByID.Remove(topicid);
				removed = true;
				// The ID is offered to every account, because this map does not record which
				// account owns the topic.
				foreach (Account x in moAccounts.Values)
				{
					x.RemoveTopic(topicid);
				}
			}

			return removed;
		}
		#endregion "Private methods"

		#region "Methods"
		/// <summary>The RTD server has received a message</summary>
		/// <param name="poMessage">Incoming message</param>
		internal void Message(Message poMessage)
		{
			try
			{
				if (poMessage is MsgRTDAccountBase oAcc)
				{
					// Messages for an account number with no Account are dropped. An Account
					// exists only once a cell has asked for a topic on it.
					if (moAccounts.TryGetValue(oAcc.AccountNumber, out Account? oAccount))
					{
						switch (poMessage.MessageType)
						{
							case MessageType.rtdAccountDetails:
								oAccount.ProcessAccountDetails(poMessage);
								break;
							case MessageType.rtdAccountDetailsResponse:
								oAccount.ProcessAccountDetailsResponse(poMessage);
								break;
							case MessageType.rtdAccountUpdate:
								oAccount.ProcessAccountUpdate(poMessage);
								break;
							case MessageType.rtdAccountNotify:
								oAccount.ProcessAccountNotify(poMessage);
								break;
							case MessageType.rtdPositionUpdate:
								oAccount.ProcessPositionUpdate(poMessage);
								break;
							default:
								Tracing.ErrorTrace("AccountData::Message Unexpected MessageType: " + poMessage.MessageType.ToString());
								break;
						}
					}
				}
			}
			catch (Exception err)
			{
				// A failing handler is traced and swallowed, so one bad message does not stop
				// later ones.
				Tracing.ErrorTrace($"MarketData::Message Error: {err}");
			}
		}

		/// <summary>Try to add a new topic</summary>
		/// <param name="excelTopic">Excel topic</param>
		/// <param name="strings">String array from Excel</param>
		/// <param name="topic">New topic</param>
		/// <returns>True if added</returns>
		public bool TryAddTopic(ExcelRtdServer.Topic excelTopic, System.Array? strings, out Topic? topic)
		{
			bool added = false;
			topic = null;

			// Null or empty arguments from Excel give false with topic left null.
			if (strings != null && strings.Length > 0)
			{
				TopicAccount? topicAccount = null;
				TopicPosition? topicPosition = null;

				// Strings are tried as an account topic first and as a position topic only if that
				// fails. Both kinds share the same Account record.
				if (TopicAccount.TryCreateTopic(excelTopic, strings, out topicAccount))
				{
					//If we don't have an account object then create one
					if (moAccounts.TryGetValue(topicAccount.AccountNumber, out Account? account) == false)
					{
						// The handler is attached only when the Account is created, so it is never
						// attached twice for one account.
						account = new(moRTDServer, topicAccount.AccountNumber);
						moAccounts[topicAccount.AccountNumber] = account;
						account.TopicUpdate += this.OnTopicUpdate;
					}

					//Try to add topic to account object
					if (account.TryAddTopic(topicAccount))
					{
						// Only topics the account accepted are indexed here, so removal can find
						// them by ID alone.
						moTopicsByID[topicAccount.TopicID] = topicAccount;
						topic = topicAccount;
						added = true;
					}
				}
				else if (TopicPosition.TryCreateTopic(excelTopic, strings, out topicPosition))
				{
					//If we don't have an account object then create one
					if (moAccounts.TryGetValue(topicPosition.AccountNumber, out Account? account) == false)
					{
						account = new(moRTDServer, topicPosition.AccountNumber);
						moAccounts[topicPosition.AccountNumber] = account;
						account.TopicUpdate += this.OnTopicUpdate;
					}

					//Try to add topic to account object
					if (account.TryAddTopic(topicPosition))
					{
						moTopicsByID[topicPosition.TopicID] = topicPosition;
						topic = topicPosition;
						added = true;
					}
				}
				else
				{
					topic = null;
				}
			}

			return added;
		}

		/// <summary>Try to remove a topic</summary>
		/// <param name="topicid">Topic ID to remove</param>
		/// <returns>True if removed</returns>
		public bool TryRemoveTopic(int topicid)
		{
			return RemoveTopic(topicid);
		}
		#endregion "Methods"

		#region "Events"
		private void OnTopicUpdate(object? sender, TopicUpdateEventArgs e)
		{
			TopicUpdate?.Invoke(sender, e);
		}
		#endregion "Events"
	}
}
