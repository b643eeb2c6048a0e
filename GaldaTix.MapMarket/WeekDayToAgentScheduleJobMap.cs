/*
 * Keeps one list of agent schedule jobs per day of the week, looked up by the Russian day name.
 * The lists are created once with the object and never replaced, so each property and
 * GetWeekDayJobs return the same live list that callers fill and read. ClearAll empties every list
 * in place.
 */
using System.Collections.Generic;
using GaldaTix.MapMarket.Market;

namespace GaldaTix.MapMarket
{
    public sealed class WeekDayToAgentScheduleJobMap
    {
        /// <summary>
        /// Lookup uses the default string comparer, so names must match exactly, including case.
        /// </summary>
        private readonly Dictionary<string, List<AgentScheduleJob>> weekDayToJob =
            new Dictionary<string, List<AgentScheduleJob>>
            {
                { "Понедельник", new List<AgentScheduleJob>() },
                { "Вторник", new List<AgentScheduleJob>() },
                { "Среда", new List<AgentScheduleJob>() },
                { "Четверг", new List<AgentScheduleJob>() },
                { "Пятница", new List<AgentScheduleJob>() },
                { "Суббота", new List<AgentScheduleJob>() },
                { "Воскресенье", new List<AgentScheduleJob>() }
            };

        public List<AgentScheduleJob> Понедельник
        {
            get
            {
                return GetWeekDayJobs("Понедельник");
            }
        }

        public List<AgentScheduleJob> Вторник
        {
            get
            {
                return GetWeekDayJobs("Вторник");
            }
        }

        public List<AgentScheduleJob> Среда
        {
            get
            {
                return GetWeekDayJobs("Среда");
            }
        }

        public List<AgentScheduleJob> Четверг
        {
            get
            {
                return GetWeekDayJobs("Четверг");
            }
        }

        public List<AgentScheduleJob> Пятница
        {
            get
            {
                return GetWeekDayJobs("Пятница");
            }
        }

        public List<AgentScheduleJob> Суббота
        {
            get
            {
                return GetWeekDayJobs("Суббота");
            }
        }

        public List<AgentScheduleJob> Воскресенье
        {
            get
            {
                return GetWeekDayJobs("Воскресенье");
            }
        }

        /// <summary>
        /// Any name other than the seven keys throws ArgumentException instead of returning null.
        /// </summary>
        public List<AgentScheduleJob> GetWeekDayJobs(string weekDayName)
        {
            List<AgentScheduleJob> jobs;
            if (!weekDayToJob.TryGetValue(weekDayName, out jobs))
                throw new System.ArgumentException(string.Format("Неизвестный день недели '{0}'", weekDayName), "weekDayName");

            return jobs;
        }

        /// <summary>
        /// The lists are cleared rather than swapped, so references already handed out see them
        /// empty.
        /// </summary>
        public void ClearAll()
        {
            Понедельник.Clear();
            Вторник.Clear();
            Среда.Clear();
            Четверг.Clear();
            Пятница.Clear();
            Суббота.Clear();
            Воскресенье.Clear();
        }
    }
}
