using System.Collections.Generic;

namespace Pelvera.SPInsight.Core
{
    public class RingBuffer<T>
    {
        public Queue<T> _queue;
        int size;

        public RingBuffer(int size)
        {
            _queue = new Queue<T>(size);
            this.size = size;
        }

        /// <summary>
        /// Keeps at most size items. When full, Add drops the oldest item before adding the new
        /// one, so order stays first in, first out.
        /// </summary>
        public void Add(T obj)
        {
            if (_queue.Count == size)
            {
                
                _queue.Dequeue();
                _queue.Enqueue(obj);

            }
            else
            {
                _queue.Enqueue(obj);
            }
        }
    }
}
