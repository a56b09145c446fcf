Imports System.Threading

''' <summary>
''' Provides a simple multiple-producer/multiple-consumer lock-free queue.
''' Note that the <c>Count</c> method has been omitted
''' because the queue can change immediatley after leaving the method. 
''' </summary>
Public NotInheritable Class LockFreeQueue


	' REENTRANCE WARNING:
	' There MUST not be any reentrance even within the same thread via a garbage
	' collection.
	' DO NOT ADD A FINALIZER TO THE LockFreeQueueNode

	' Linked list of nodes governed by mHead and mTail

	Private mHead As Object
	''' <summary>
	''' mHead always points to a sentinel node whose Item is already consumed; the first queued item
	''' is mHead.Next. mTail may lag one node behind the true last node.
	''' </summary>
	Private mTail As Object

	''' <summary>
	''' Creates an instance of the <c>LockFreeQueue</c>.
	''' </summary>
	Public Sub New()
		' Starting with a dummy node keeps head and tail never Nothing. The queue is empty when
		' head is tail and its Next is Nothing.
		mHead = New LockFreeQueueNode()
		mTail = mHead
	End Sub

	''' <summary>
	''' Adds the specified <c>LockFreeQueueNode</c> to the end of the
	''' queue.
	''' </summary>
	''' <param name="item">The <c>LockFreeQueueNode</c> to be added</param>
	Public Sub Enqueue(ByVal item As Object)
		Dim lpTail As Object = Nothing
		Dim lpNext As Object

		' A new node is created for every item. A Nothing item is allowed, but the parameterless
		' Dequeue cannot tell it apart from an empty queue.
		Dim lpNode As New LockFreeQueueNode
		lpNode.Item = item

		Dim loww As Boolean = False
		Do Until loww
			' Tail and its Next are read as a snapshot, then mTail is checked again so that Next
			' belongs to the current tail.
			lpTail = mTail
			lpNext = DirectCast(lpTail, LockFreeQueueNode).Next

			If mTail Is lpTail Then
				If lpNext Is Nothing Then
					' The node is linked only if tail.Next is still Nothing; if another producer
					' won, the CAS fails and the loop retries.
					loww = CAS(DirectCast(mTail, LockFreeQueueNode).Next, lpNode, Nothing)
				Else
					' The tail is lagging, so this advances it for the other thread before
					' retrying.
					CAS(mTail, lpNext, lpTail)
				End If
			End If
		Loop

		' This swings the tail to the new node. Failure is harmless because another thread has
		' already advanced it.
		CAS(mTail, lpNode, lpTail)
	End Sub

	''' <summary>
	''' Adds the specified <c>LockFreeQueueNode</c> collection to the end of the
	''' queue.
	''' </summary>
	''' <param name="c">The <c>ICollection</c> containing the
	''' <c>LockFreeQueueNode</c> objects to add</param>
	Public Sub EnqueueRange(ByVal c As ICollection)
		' This is not atomic as a whole: items are enqueued one at a time and other producers may
		' interleave. A Nothing collection throws.
		For Each lo As Object In c
			Enqueue(lo)
		Next
	End Sub


	''' <summary>
	''' Gets the <c>LockFreeQueueNode</c> at the beginning of this
	''' queue.
	''' </summary>
	''' <returns>The <c>LockFreeQueueNode</c> that is removed from the 
	''' beginning of the queue</returns>
	Public Function Dequeue() As Object
		Dim lo As Object = Nothing
		' This returns Nothing both for an empty queue and for a queued Nothing item.
		Dequeue(lo)
		Return lo
	End Function

	''' <summary>
	''' Gets the <c>LockFreeQueueNode</c> at the beginning of this queue.
	''' </summary>
	''' <param name="item">The <c>LockFreeQueueNode</c> at the beginning of 
	''' the queue</param>
	''' <returns>If successful, both the item and the return value are 
	''' populated.
	''' <list type="table">
	'''		<item>
	'''			<term>True</term>
	'''			<description><c>item</c> is populated with the 
	'''				<c>LockFreeQueue</c>.</description>
	'''		</item>
	'''		<item>
	'''			<term>False</term>
	'''			<description><c>item</c> is <c>Nothing</c> and no object was
	'''				returned because the queue is empty</description>
	'''		</item>
	''' </list>
	''' </returns>
	Public Function Dequeue(ByRef item As Object) As Boolean
		'TAKE CARE:
		' There MUST not be any reentrance even within the same thread via a garbage
		' collection. 
		' DO NOT ADD A FINALIZER TO THE LockFreeQueueNode

		item = Nothing

		'Do NOT use the DirectCast on the following 3 lines.
		'DirectCast will throw an exception on garbage collection
		Dim lpHead As Object
		Dim lpTail As Object
		Dim lpNext As Object

		Dim loww As Boolean = False
		Do Until loww
			lpHead = mHead
			lpTail = mTail
			' Next is read before head is validated, so a head that changed meanwhile is caught by
			' the check below.
			lpNext = DirectCast(lpHead, LockFreeQueueNode).Next

			'Check that head, tail and next are consistent before applying the CAS
			'Don't use swap because the value of the head didn't change
			If lpHead Is mHead Then

				'Are they the same?

				If lpHead Is lpTail Then

					'Yes, then either the queue is empty ...
					If lpNext Is Nothing Then
						' An empty queue returns False with item left as Nothing.
						Return False
					Else
						'...or the tail is pointing to something else while enqueueing.
						CAS(mTail, lpNext, lpTail)
					End If

				Else

					'The head and the tail are different so there is something
					' in the queue.
					item = DirectCast(lpNext, LockFreeQueueNode).Item

					' Update Head from the next node.
					loww = CAS(mHead, lpNext, lpHead)

				End If
			End If
		Loop ' end of loop

		' This is reached only after the head CAS succeeded; the dequeued node becomes the new
		' sentinel.
		Return True

	End Function

	''' <summary>
	''' Empties the queue and returns a collection of the objects in the queue.
	''' </summary>
	''' <returns>An <c>ICollection</c> the <c>LockFreeQueueNode</c> objects
	''' previously contained in the queue</returns>
	Public Function DequeueAll() As ICollection

		Dim lpHead As Object
		Dim lpTail As Object
		Dim lpNext As Object

		Dim lpHeadNode As LockFreeQueueNode = Nothing
		Dim lpTailNode As LockFreeQueueNode = Nothing

		Dim loww As Boolean = False
		Do Until loww
			lpHead = mHead
			lpTail = mTail
			lpNext = DirectCast(lpHead, LockFreeQueueNode).Next

			'Check that head, tail and next are consistent before applying the CAS
			'Don't use swap because the value of the head didn't change
			If lpHead Is mHead Then

				'Are they the same?

				If lpHead Is lpTail Then

					'Yes, then either the queue is empty ...
					If lpNext Is Nothing Then
						' An empty queue yields Nothing, not an empty collection.
						Return Nothing
					Else
						'...or the tail is pointing to something else while enqueueing.
						CAS(mTail, lpNext, lpTail)
					End If

				Else

					'The head and the tail are different so there is something
					' in the queue.
					' Update Head from the next node.
					loww = CAS(mHead, lpTail, lpHead)
					' These values are used only after a successful CAS ends the loop; on a failed
					' CAS they are overwritten next pass.
					lpHeadNode = CType(lpHead, LockFreeQueueNode)
					lpTailNode = CType(lpTail, LockFreeQueueNode)

				End If

			End If
		Loop

		' At this point, Head was successful at swapping itself out and
		' therefore we can cycle through from headNode to tailNode.
		'lpHeadNode is head's old value, and lpTailNode's new value.

		Dim loAL As New ArrayList
		' This walks from the old sentinel to the snapshot tail. With A, B, C queued and the tail
		' at C, the list is A, B, C, and C's node becomes the new sentinel.
		Do Until lpHeadNode Is lpTailNode
			loAL.Add(CType(lpHeadNode.Next, LockFreeQueueNode).Item)
			lpHeadNode = CType(lpHeadNode.Next, LockFreeQueueNode)
		Loop

		If loAL.Count > 0 Then
			Return loAL
		Else
			' Nothing is returned instead of an empty list.
			Return Nothing
		End If

	End Function

	''' <summary>
	''' Removes all the elements from the <c>LockFreeQueue</c>.
	''' This method returns no value.
	''' </summary>
	Public Sub Clear()
		' Only items up to the tail snapshot are removed; items enqueued concurrently afterwards
		' may remain.
		DequeueAll()
	End Sub

	''' <summary>
	''' Compare And Set. This routine is the key to making this code as lock-free
	''' as possible. Rather than a lock-style set, we do a comparison and set
	''' in one operation. However the <c>CompareExchange</c> call is none blocking
	''' in the Interlocked sense.
	''' </summary>
	''' <param name="location">The object to take control of.</param>
	''' <param name="newvalue">The object to replace the <c>location </c>object
	''' if successful.</param>
	''' <param name="comparand">The object to compare with the <c>location</c> 
	''' object.</param>
	''' <returns>If successful, returns True, otherwise returns false.
	''' <list type = "bullet">
	''' <item>False:<c>comparand</c> did not match <c>value</c>, so no swap
	''' occured.</item>
	''' <item>True:<c>comparand</c> matched <c>value</c>, so that the value 
	''' was replaced with <c>newvalue</c>.</item>
	''' </list>
	''' </returns>
	Private Shared Function CAS(ByRef location As Object, ByVal newvalue As Object, ByVal comparand As Object) As Boolean
		' CompareExchange returns the original value, so reference equality with comparand means
		' the swap took place.
		Return (comparand Is System.Threading.Interlocked.CompareExchange(location, newvalue, comparand))
	End Function

	''' <summary>
	''' The node object that contains the queued data.
	''' </summary>
	Friend NotInheritable Class LockFreeQueueNode

		''' <summary>
		''' The next LockFreeQueueNode object or Nothing.
		''' </summary>
		Public [Next] As Object

		''' <summary>
		''' Specifies or returns the item associated with this node.
		''' </summary>
		Public Item As Object

	End Class

End Class
