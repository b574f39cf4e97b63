/*
 * Enumerations for recurring schedules: interval kinds, weekday bit flags, which week of a month,
 * and calendar months numbered 1 to 12. Here they serve the sync's local path, which skips items
 * whose interval type is null or None (0).
 */
using System;

namespace ZalsaLio.ExternalSync.RegenerateAllObjectItemLogs.Enums
{
    public enum IntervalType
    {
        None                 = 0,
        Daily                = 1,
        Weekly               = 2,
        SpecificDayInMonth   = 3,
        NthWeekdayOfMonth    = 4,
        Yearly               = 5,
    }

    /// <summary>
    /// Each day owns one bit, so days combine with |; for example Monday | Wednesday is 0b101,
    /// which is 5.
    /// </summary>
    [Flags]
    public enum WeekdayFlag
    {
        Monday    = 0b00000001,
        Tuesday   = 0b00000010,
        Wednesday = 0b00000100,
        Thursday  = 0b00001000,
        Friday    = 0b00010000,
        Saturday  = 0b00100000,
        Sunday    = 0b01000000
    }

    public enum NthWeekOfMonth
    {
        FirstWeek  = 1,
        SecondWeek = 2,
        ThirdWeek  = 3,
        FourthWeek = 4,
        LastWeek   = 5,
    }

    public enum Month
    {
        January   =  1,
        February  =  2,
        March     =  3,
        April     =  4,
        May       =  5,
        June      =  6,
        July      =  7,
        August    =  8,
        September =  9,
        October   = 10,
        November  = 11,
        December  = 12,
    }
}
