using System;
using System.Collections.Generic;
using System.Threading;
using Melroro.Zennoto.Entities;
using Melroro.Zennoto.Interfaces;

namespace Melroro.Zennoto
{
    /// <summary>
    /// A service that allows communication with the server to send mesasges from within an Unity Scene
    /// It dispatches the network requests to a worker thread so that the messages can be sent synchonously to the server.
    /// </summary>
    public class Service
    {
        /// <summary>
        /// Lazy's default mode runs the constructor only once, even if several threads read
        /// Instance for the first time together.
        /// </summary>
        private static readonly Lazy<Service> lazy = new Lazy<Service>(()=>new Service());
        public static Service Instance { get { return lazy.Value; } }

        private readonly Store _store;
        private readonly ISender _sender;
        private bool _isRunning;
        private Thread _senderThread;

        private Service()
        {
            _sender = new LogFileSender();
            _store = new Store();
            _isRunning = false;
        }

        /// <summary>
        /// Add a GPS Position that can be sent to the server
        /// </summary>
        /// <param name="longitude">Longitude in degrees</param>
        /// <param name="latitude">Latitude in degrees</param>
        /// <param name="speed">Speed in m/s</param>
        /// <param name="heading">Heading in degrees</param>
        /// <param name="vehicleId">ID that should be used for sending to the server</param>
        /// <param name="timestamp">Timestamp of the event</param>
        public void Add(double longitude, double latitude, double speed, double heading, string vehicleId, DateTime timestamp)
        {
            _store.Add(
                new GPSPosition
                {
                    longitude = longitude,
                    latitude = latitude,
                    speed = speed,
                    heading = heading,
                    vehicleId = vehicleId,
                    timestamp = timestamp
                });
        }


        public List<GPSPosition> FetchValidPosition()
        {
            return _store.FetchValidPosition();
        }

        /// <summary>
        /// Starts the sending queue
        /// </summary>
        public void Start()
        {
            // A second Start while running returns here, so only one worker thread is created.
            if (_isRunning) return;

            // Background thread, so the worker does not keep the process alive once all foreground
            // threads have finished.
            _senderThread = new Thread(() => _sender.Start())
            {
                Priority = ThreadPriority.Normal,
                IsBackground = true
            };

            _senderThread.Start();
            _isRunning = true;
        }

        /// <summary>
        /// Stops the sending queue
        /// </summary>
        public void Stop()
        {
            // Clearing the flag lets a later Start create a fresh worker thread.
            _isRunning = false;
            // Before the first Start there is no thread, so Stop only clears the flag.
            if (_senderThread != null)
                _senderThread.Abort();
        }
    }
}
