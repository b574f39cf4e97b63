/*
 * Walks an ordered array of tracking coordinates, handling one point per Next call, and cuts it
 * into consecutive index ranges. Each range goes to the saveSegment callback as workorder id,
 * array, start and count. A point with a null ResourceId lies outside every zone; any other
 * ResourceId is the workorder the point lies in. Single-point excursions are smoothed away, and a
 * stay outside that reaches the overhead margin switches to an overhead state whose range is saved
 * under workorder -1. Callers loop on Next until it returns false, and that last call saves the
 * remaining range.
 */
using System;
using ZalsaLio.Core.Services.TimeReportSplitting;

namespace ZalsaLio.ExternalSync.DataPortal.TimeReportSplitting
{
    public class TrackingStateMachine
    {
        /// <summary>
        /// Unknown is the default and holds only before the first point; Overhead is entered only
        /// from Outside.
        /// </summary>
        private enum State
        {
            Unknown,
            Inside,
            Outside,
            Overhead
        }

        /// <summary>
        /// A named null, so that NextIsInZone(Outside) tests whether the next point lies outside
        /// every zone.
        /// </summary>
        private static readonly int? Outside = null;

        private readonly Action<int> _ensureSegmentListCreated;
        private readonly Action<int, ICoordinateModelResult[], int, int> _saveSegment;
        private readonly double _overheadMarginMinutes;
        private readonly ICoordinateModelResult[] _trackingCoordinates;
        private State _currentState;
        private State _previousState;
        private DateTime _outsideStartTimestamp;
        /// <summary>
        /// 0 means no workorder has been seen yet, and a ResourceId of 0 cannot be told apart from
        /// that.
        /// </summary>
        private int _lastSeenWorkorderId;
        /// <summary>
        /// Start index of the open range; each save moves it to the first index not yet saved.
        /// </summary>
        private int _segmentStart;
        /// <summary>
        /// Last index counted as inside, used to cut the workorder range off before trailing
        /// outside points when overhead begins.
        /// </summary>
        private int _lastInsideIndex;
        private int _i;

        public TrackingStateMachine
        (
            Action<int> ensureSegmentListCreated,
            Action<int, ICoordinateModelResult[], int, int> saveSegment,
            ICoordinateModelResult[] trackingCoordinates,
            TimeSpan overheadMargin
        )
        {
            _ensureSegmentListCreated = ensureSegmentListCreated;
            _saveSegment = saveSegment;
            _trackingCoordinates = trackingCoordinates;
            _i = 0;
            _segmentStart = _i;
            _overheadMarginMinutes = overheadMargin.TotalMinutes;
        }

        public bool Next()
        {
            if (_i >= _trackingCoordinates.Length)
            {
                TransitionToComplete();
                return false;
            }

            var currentWorkorderId = 0;

            var currentResourceId = _trackingCoordinates[_i].ResourceId;
            if (currentResourceId == Outside)
            {
                // A null point that follows overhead stays overhead, so overhead ends only at an
                // inside point.
                _currentState = _previousState == State.Overhead ? State.Overhead : State.Outside;
            }
            else
            {
                _currentState = State.Inside;
                currentWorkorderId = currentResourceId!.Value;
                _ensureSegmentListCreated(currentWorkorderId);
            }

            // Only these seven pairs have handlers; Overhead followed by Overhead does nothing, so
            // such points just extend the open range. A handler may overwrite _currentState, and
            // that value becomes the previous state below.
            if (_previousState == State.Outside && _currentState == State.Inside) TransitionFromOutsideToInside(currentWorkorderId);
            else if (_previousState == State.Outside && _currentState == State.Outside) HandleStillOutside(currentWorkorderId);
            else if (_previousState == State.Inside && _currentState == State.Inside) HandleStillInside(currentWorkorderId);
            else if (_previousState == State.Inside && _currentState == State.Outside) TransitionFromInsideToOutside(currentWorkorderId);
            else if (_previousState == State.Overhead && _currentState == State.Inside) TransitionFromOverheadToInside(currentWorkorderId);
            else if (_previousState == State.Unknown && _currentState == State.Inside) InitializeInside(currentWorkorderId);
            else if (_previousState == State.Unknown && _currentState == State.Outside) InitializeOutside(currentWorkorderId);

            _previousState = _currentState;
            _i++;

            return true;
        }

        private bool NextIsInZone(int? workorderId)
            => _i + 1 < _trackingCoordinates.Length && _trackingCoordinates[_i + 1].ResourceId == workorderId;

        private void TransitionToComplete()
        {
            // Example: 10 points with range start 6 save indices 6 to 9 as count 4; an empty array
            // saves a count of 0 under -1.
            if (_previousState == State.Overhead || _lastSeenWorkorderId == 0)
            {
                _saveSegment(-1, _trackingCoordinates, _segmentStart, _i - _segmentStart);
                return;
            }

            _saveSegment(_lastSeenWorkorderId, _trackingCoordinates, _segmentStart, _i - _segmentStart);
        }

        private void TransitionFromOutsideToInside(int currentWorkorderId)
        {
            // A lone inside point followed by an outside point counts as noise: the state is
            // forced back to Outside and no workorder is recorded.
            if (NextIsInZone(Outside))
            {
                _currentState = State.Outside;
                return;
            }

            // Entering a different workorder closes the previous range at i-1, so the outside
            // points in between belong to it. Re-entering the same workorder, or entering a first
            // one, keeps the range open, so leading outside points join the first workorder.
            if (_lastSeenWorkorderId != 0 && _trackingCoordinates[_i].ResourceId != _lastSeenWorkorderId)
            {
                _saveSegment(_lastSeenWorkorderId, _trackingCoordinates, _segmentStart, _i - _segmentStart);
                _segmentStart = _i;
                _lastSeenWorkorderId = currentWorkorderId;
                return;
            }

            _lastSeenWorkorderId = currentWorkorderId;
        }

        private void HandleStillOutside(int currentWorkorderId)
        {
            bool HasBeenOutsideLongerThanOverheadMargin()
                => _trackingCoordinates[_i].Timestamp.Subtract(_outsideStartTimestamp).TotalMinutes >= _overheadMarginMinutes;

            // Example: margin 10 min, workorder 7 on indices 0–4, outside from index 5 at 10:00.
            // At index 7 at 10:12, 12 ≥ 10 enters Overhead, saves (7, 0, 5) and starts the next
            // range at 5.
            if (HasBeenOutsideLongerThanOverheadMargin())
            {
                _currentState = State.Overhead;

                // If no inside point follows the range start, for example when tracking began
                // outside, nothing is saved here, and the whole open range later goes out under
                // -1.
                if (_lastInsideIndex - _segmentStart > 0)
                {
                    _saveSegment(_lastSeenWorkorderId, _trackingCoordinates, _segmentStart, _lastInsideIndex - _segmentStart + 1);
                    _segmentStart = _lastInsideIndex + 1;
                }
            }
        }

        private void HandleStillInside(int currentWorkorderId)
        {
            // A direct hop from one workorder to another ends the old range just before i.
            if (_trackingCoordinates[_i].ResourceId != _lastSeenWorkorderId)
            {
                _saveSegment(_lastSeenWorkorderId, _trackingCoordinates, _segmentStart, _i - _segmentStart);
                _segmentStart = _i;
            }

            _lastSeenWorkorderId = currentWorkorderId;
            _lastInsideIndex = _i;
        }

        private void TransitionFromInsideToOutside(int currentWorkorderId)
        {
            // A lone outside point between two points of the same workorder counts as noise: the
            // state stays Inside and the point is counted as inside.
            if (NextIsInZone(_lastSeenWorkorderId))
            {
                _currentState = State.Inside;
                _lastInsideIndex = _i;
                return;
            }

            // The outside timer starts at the first outside point, and later outside points are
            // measured against it.
            _outsideStartTimestamp = _trackingCoordinates[_i].Timestamp;
        }

        private void TransitionFromOverheadToInside(int currentWorkorderId)
        {
            // A lone inside point within overhead is ignored.
            if (NextIsInZone(Outside))
            {
                _currentState = State.Overhead;
                return;
            }

            // Continuing the example, an inside point at index 9 saves (-1, 5, 4), covering
            // overhead indices 5 to 8.
            _saveSegment(-1, _trackingCoordinates, _segmentStart, _i - _segmentStart);
            _segmentStart = _i;
            _lastSeenWorkorderId = currentWorkorderId;
        }

        private void InitializeInside(int currentWorkorderId)
        {
            _lastSeenWorkorderId = currentWorkorderId;
            _segmentStart = 0;
        }

        private void InitializeOutside(int currentWorkorderId)
        {
            _outsideStartTimestamp = _trackingCoordinates[_i].Timestamp;
            _segmentStart = 0;
        }
    }
}
