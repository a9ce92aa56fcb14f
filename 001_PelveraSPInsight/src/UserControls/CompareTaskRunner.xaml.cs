/*
 * Tracks two rolling series of memory readings, source and target, for the control's XAML to bind
 * to. When the control loads, each ring buffer is seeded with 59 empty samples and a one-second
 * timer starts. Source and Target append real readings given in bytes, and every tick appends an
 * empty sample to both series. After each append, the buffer's underlying queue is written into a
 * dependency property so bindings can read the current series. InitMemoryWatch must run before
 * Source or Target, since the buffers are null until then.
 */
using Microsoft.Win32;
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Threading;
using Microsoft.VisualBasic;
using System.Collections.Generic;
using Pelvera.SharePoint.ObjectModel;
using Pelvera.DockitSPMgr.Core;
using Microsoft.SharePoint.Client;
using Pelvera.SPInsight.Core;
using Pelvera.SharePoint.Remoting;
using System.Collections;

namespace Pelvera.SPInsight.UserControls {
    public partial class CompareTaskRunner : UserControl {
        //* Private Variables
        private RingBuffer<MemorySample> _sourceMemoryQueue;
        private RingBuffer<MemorySample> _targetMemoryQueue;
        private static readonly DependencyProperty sourceMemoryQueueProperty = DependencyProperty.Register("sourceMemoryQueue", typeof(Queue<MemorySample>), typeof(CompareTaskRunner));
        private static readonly DependencyProperty targetMemoryQueueProperty = DependencyProperty.Register("targetMemoryQueue", typeof(Queue<MemorySample>), typeof(CompareTaskRunner));
        public DispatcherTimer dispatcherTimer = new DispatcherTimer();

        /// <summary>
        /// Constructor
        /// </summary>
        public CompareTaskRunner() {
            InitializeComponent();
        }

        /// <summary>
        /// Each sample stores its size in KiB and the time it was taken.
        /// </summary>
        public class MemorySample {
            /// <summary>
            /// Takes a byte count and keeps it in KiB by integer division. For example, 5,242,880
            /// bytes is stored as 5120.
            /// </summary>
            public static MemorySample Generate(long value) {
                return new MemorySample {
                    ByteCount = (value / 1024),
                    Timestamp = DateTime.Now
                };

            }

            /// <summary>
            /// Produces a sample with ByteCount 0, used as a timer tick marker.
            /// </summary>
            public static MemorySample GenerateDummy() {
                return new MemorySample {
                    Timestamp = DateTime.Now
                };
            }

            public string HumanReadableByteCount {
                get {
                    // A second division turns KiB into MiB, truncating, so 5120 becomes "5MB" and
                    // anything under 1024 KiB shows "0MB".
                    long miB = ByteCount / 1024;
                    return $"{miB}MB";
                }
            }
            public long ByteCount { get; set; }
            public DateTime Timestamp { get; set; }
        }


        public string TaskName { get; set; }

        public void InitMemoryWatch() {
            _sourceMemoryQueue = new RingBuffer<MemorySample>(60);
            _targetMemoryQueue = new RingBuffer<MemorySample>(60);
            // Seed timestamps run one second apart, from 59 seconds ago to one second ago, so the
            // series starts as a full minute of zero readings.
            var _timestamp = DateTime.Now - TimeSpan.FromSeconds(60);
            for (int i = 0; i < 59; i++) {
                _timestamp = _timestamp + TimeSpan.FromSeconds(1);
                _sourceMemoryQueue.Add(new MemorySample { Timestamp = _timestamp });
                _targetMemoryQueue.Add(new MemorySample { Timestamp = _timestamp });
            }
            dispatcherTimer.Tick += dispatcherTimer_Tick;
            dispatcherTimer.Interval = new TimeSpan(0, 0, 1);
            dispatcherTimer.Start();
        }

        public void Source(long value) {
            MemorySample sample = MemorySample.Generate(value);
            _sourceMemoryQueue.Add(sample);
            this.sourceMemoryQueue = _sourceMemoryQueue._queue;
        }

        public void Target(long value) {
            MemorySample sample = MemorySample.Generate(value);
            _targetMemoryQueue.Add(sample);
            this.targetMemoryQueue = _targetMemoryQueue._queue;
        }

        private void dispatcherTimer_Tick(object sender, EventArgs e) {
            // The timer stops once the control is hidden, but this tick still adds its sample.
            if (!this.IsVisible) {
                dispatcherTimer.Stop();
            }
            var dummy = MemorySample.GenerateDummy();
            // The same dummy instance goes into both buffers.
            _sourceMemoryQueue.Add(dummy);
            _targetMemoryQueue.Add(dummy);
            // The property is first set to a fresh empty queue and then back to the buffer's
            // queue. A dependency property raises no change when it is set to the same reference,
            // so this forces bound views to refresh.
            this.sourceMemoryQueue = new Queue<MemorySample>();
            this.sourceMemoryQueue = _sourceMemoryQueue._queue;
            this.targetMemoryQueue = new Queue<MemorySample>();
            this.targetMemoryQueue = _targetMemoryQueue._queue;
        }

        public Queue<MemorySample> sourceMemoryQueue {
            get {
                return (Queue<MemorySample>)GetValue(sourceMemoryQueueProperty);
            }
            set {
                SetValue(sourceMemoryQueueProperty, value);
            }
        }

        public Queue<MemorySample> targetMemoryQueue {
            get {
                return (Queue<MemorySample>)GetValue(targetMemoryQueueProperty);
            }
            set {
                SetValue(targetMemoryQueueProperty, value);
            }
        }

        private void CompareTaskRunner_Loaded(object sender, RoutedEventArgs e) {
            InitMemoryWatch();
        }
    }

}
