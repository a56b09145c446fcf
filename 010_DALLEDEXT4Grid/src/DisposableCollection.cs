/*
 * Collects disposables and disposes each, in the order added, when this collection is itself
 * disposed.
 */
using System.Collections;
using System;

namespace DALLEDEX.T4Grid
{
	internal class DisposableCollection : IDisposable
	{
		private ArrayList mDisposeList = new ArrayList();
		public DisposableCollection()
		{
		}
		
		public void Add(IDisposable item)
		{
			mDisposeList.Add(item);
		}
		
		public void Dispose()
		{
			foreach (IDisposable item in mDisposeList) {
				item.Dispose();
			}
			// Emptying the list makes a second Dispose call do nothing.
			mDisposeList.Clear();
		}
	}
}
