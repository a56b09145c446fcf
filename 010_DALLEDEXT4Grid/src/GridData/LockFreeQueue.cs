/*
 * Two unbounded queues, one for objects and one generic, that coordinate concurrent callers with
 * Interlocked compare-and-swap instead of locks. Each keeps a linked list that begins with a
 * sentinel node whose item is already consumed. Enqueue links a node after the last one and then
 * moves the tail, Dequeue advances the head one node, and DequeueAll moves it to the observed tail
 * in one swap. A thread that finds the tail behind the last node moves it forward before retrying.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Threading;


namespace DALLEDEX.T4Grid.GridData
{
	sealed class Node
	{
		public object Next;
		public object Item;

		public Node() { }
	}


	public sealed class LockFreeQueue
	{
		object mHead;
		object mTail;

		public LockFreeQueue()
		{
			// The list starts with a sentinel node, so head and tail are never null and an empty
			// queue is head == tail with no next node.
			mHead = new Node();
			mTail = mHead;
		}

		public void Enqueue(object item)
		{
			object tail = null;
			object next;
			Node node = new Node();
			node.Item = item;

			Boolean bSucceeded = false;

			while (!bSucceeded)
			{
				tail = mTail;
				next = ((Node)tail).Next;

				if (mTail == tail)
				{
					if (next == null)
					{
						// Linking succeeds only if the last node still has no successor; otherwise
						// another enqueuer got there first and the loop retries.
						bSucceeded = CAS(ref ((Node)mTail).Next, node, null);
					}
					else
					{
						// The tail lags behind an already linked node; moving it forward here
						// means no thread waits on the enqueuer that linked it.
						CAS(ref mTail, next, tail);
					}
				}
			}

			// May fail when another thread has already advanced the tail past this node, which
			// leaves the list consistent.
			CAS(ref mTail, node, tail);
		}



		public void EnqueueRange(ICollection c)
		{
			foreach (Object o in c)
			{
				Enqueue(o);
			}
		}


		/// <summary>
		/// Returns null both for an empty queue and for a stored null; the bool overload tells them
		/// apart.
		/// </summary>
		public object Dequeue()
		{
			object result = null;
			Dequeue(out result);
			return result;
		}


		public bool Dequeue(out object item)
		{
			item = null;
			object head = null;
			Boolean bSucceeded = false;

			while (!bSucceeded)
			{

				head = mHead;
				object tail = mTail;
				object next = ((Node)head).Next;

				if (head == mHead)
				{
					if (head == tail)
					{
						if (next == null)
						{
							return false;
						}
						CAS(ref mTail, next, tail);
					}
					else
					{
						item = ((Node)next).Item;
						bSucceeded = CAS(ref mHead, next, head);
					}
				}
			}
			return true;
		}


		public ArrayList DequeueAll()
		{
			Node head = null;
			Node tail = null;

			Boolean bSucceeded = false;

			while (!bSucceeded)
			{

				object head1 = mHead;
				object tail1 = mTail;
				object next = ((Node)head1).Next;

				if (head1 == mHead)
				{
					if (head1 == tail1)
					{
						if (next == null)
						{
							return new ArrayList();
						}
						CAS(ref mTail, next, tail1);
					}
					else
					{
						// Takes every node up to the tail seen above in one swap; nodes enqueued
						// after that snapshot stay in the queue.
						bSucceeded = CAS(ref mHead, tail1, head1);
						head = head1 as Node;
						tail = tail1 as Node;
					}
				}
			}
		
			ArrayList result = new ArrayList( 20000 );
			// Walks from the old sentinel to the snapshot tail, which becomes the new sentinel, so
			// its item is returned here and not dequeued again.
			while (head != tail)
			{
				result.Add( ((Node)head.Next).Item );
				head = head.Next as Node;
			}
			if (result.Count > 0)
			{
				return result;
			}
			return null;
		}

		public void Clear()
		{
			DequeueAll();
		}

		static bool CAS(ref object location, object newvalue, object comparand)
		{
			// True only when the location held comparand and now holds newvalue.
			return comparand == Interlocked.CompareExchange(ref location, newvalue, comparand);
		}
	}



	public sealed class LockFreeQueue<T>
	{
		sealed class Node
		{
			public Node Next;
			/// <summary>
			/// Readonly, so an item cannot change after its node is linked where other threads see
			/// it.
			/// </summary>
			public readonly T Item;

			public Node(T item)
			{
				Item = item;
			}
			public Node()
			{
				Item = default(T);
			}
		}

		Node mHead;
		Node mTail;

		public LockFreeQueue()
		{
			mHead = new Node();
			mTail = mHead;
		}

		public void Enqueue(T item)
		{
			Node tail = null;
			Node next;
			Node node = new Node(item);

			Boolean bSucceeded = false;

			while (!bSucceeded)
			{
				tail = mTail;
				next = tail.Next;

				if (mTail == tail)
				{
					if (next == null)
					{
						bSucceeded = CAS(ref mTail.Next, node, null);
					}
					else
					{
						CAS(ref mTail, next, tail);
					}
				}
			}

			CAS(ref mTail, node, tail);
		}



		public void EnqueueRange(IEnumerable<T> c)
		{
			foreach (T o in c)
			{
				Enqueue(o);
			}
		}


		public T Dequeue()
		{
			T result = default(T);
			Dequeue(out result);
			return result;
		}


		public bool Dequeue(out T item)
		{
			item = default(T);
			Node head = null;
			bool bSucceeded = false;

			while (!bSucceeded)
			{

				head = mHead;
				Node tail = mTail;
				Node next = head.Next;

				if (head == mHead)
				{
					if (head == tail)
					{
						if (next == null)
						{
							return false;
						}
						CAS(ref mTail, next, tail);
					}
					else
					{
						item = next.Item;
						bSucceeded = CAS(ref mHead, next, head);
					}
				}
			}
			return true;
		}


		public List<T> DequeueAll()
		{
			Node head = null;
			Node tail = null;

			bool bSucceeded = false;

			while (!bSucceeded)
			{
				Node h = mHead;
				Node t = mTail;
				Node next = h.Next;

				if (h == mHead)
				{
					if (h == t)
					{
						if (next == null)
						{
							return new List<T>();
						}
						CAS(ref mTail, next, t);
					}
					else
					{
						bSucceeded = CAS(ref mHead, t, h);
						head = h;
						tail = t;
					}
				}
			}

			List<T> result = new List<T>();
			while (head != tail)
			{
				result.Add(head.Next.Item);
				head = head.Next;
			}
			if (result.Count > 0)
			{
				return result;
			}
			return null;
		}


		public void Clear()
		{
			DequeueAll();
		}

		static bool CAS(ref Node location, Node newvalue, Node comparand)
		{
			return comparand == Interlocked.CompareExchange(ref location, newvalue, comparand);
		}
	}
}
