using System;
using System.Collections.Generic;
using Serilog;
using ZalsaLio.ExternalSync.Zennoto.Entities;
using ZalsaLio.ExternalSync.Zennoto.Interfaces;
using System.Threading;

namespace ZalsaLio.ExternalSync.Zennoto
{
    public class Service
    {
        private readonly Store _store;
        private readonly ISender _sender;
        private bool _isRunning;
        private Thread _senderThread;

        /// <summary>
        /// Use lazy approach since i dont know if we want many instances of this
        /// </summary>
        private static readonly Lazy<Service> lazy = new Lazy<Service>(() => new Service());
        /// <summary>
        /// Lazy&lt;T&gt; defaults to thread-safe creation, so concurrent first calls still share
        /// one instance.
        /// </summary>
        public static Service Instance { get { return lazy.Value; } }

        private Service()
        {
            // Exports go to zennoto's REST api; LogFileSender is the debug sender that writes them to
            // a local file instead.
            _sender = new Sender();
            _store = new Store();
            _isRunning = false;
        }

        /// <summary>
        /// Positions are only queued here; they leave the store at the next five-second send round.
        /// </summary>
        public void Add(double longitude, double latitude, double speed, double heading, string vehicleId, DateTime timestamp)
        {
            _store.Add(new GPSPosition() { longitude = longitude, latitude = latitude, speed = speed, heading = heading, vehicleId = vehicleId, timestamp = timestamp });
        }

        /// <summary>
        /// returns the stored positions that pass the timestamp and speed checks and empties the store
        /// </summary>
        /// <returns>list of valid gpsPosition</returns>
        public List<GPSPosition> FetchValidPosition()
        {
            return _store.FetchValidPosition();
        }

        /// <summary>
        /// Start polling sender
        /// Starts on a separate thread
        /// </summary>
        public void Start()
        {
            // A second Start while running returns without creating another thread.
            if(_isRunning)
            {
                return;
            }

            // As a background thread, the endless send loop does not keep the process alive; a
            // send in progress is cut off at exit.
            _senderThread = new Thread(() =>
            {
                _sender.Start();
            })
            { Priority = ThreadPriority.Normal, IsBackground = true };

            _senderThread.Start();

            _isRunning = true;
        }

        /// <summary>
        /// Stop the sender thread
        /// </summary>
        public void Stop()
        {
            _isRunning = false;
            _senderThread.Abort();
        }
    }
}
