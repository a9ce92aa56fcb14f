/*
 * Runs a typed callback on the thread pool, unboxing the state back to T.
 */
using System;
using System.Threading;

namespace DataCollection
{
	internal class ThreadPoolHelper
	{
		internal static bool QueueOnThreadPool<T>(T state, Action<T> callback)
		{
			return ThreadPool.QueueUserWorkItem(new WaitCallback(item => callback((T)item)), state);
		}
	}
}
