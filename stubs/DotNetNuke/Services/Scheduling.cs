// Stand-in for DotNetNuke.Services.Scheduling (DNN host): the scheduler client base, its history item, and a
// plain scheduler that runs the due rows of dbo.Schedule and records dbo.ScheduleHistory.
using System;
using System.Data;
using System.Text;
using System.Threading;
using DotNetNuke.Data;

namespace DotNetNuke.Services.Scheduling
{
    public class ScheduleHistoryItem
    {
        private readonly StringBuilder _logNotes = new StringBuilder();

        public DateTime StartDate { get; set; } = DateTime.Now;
        public DateTime EndDate { get; set; }
        public bool Succeeded { get; set; }
        public string LogNotes => _logNotes.ToString();

        public void AddLogNote(string notes)
        {
            _logNotes.Append(notes).Append("<br />");
        }
    }

    public abstract class SchedulerClient
    {
        public ScheduleHistoryItem ScheduleHistoryItem { get; set; } = new ScheduleHistoryItem();
        public string Status { get; set; } = "";

        public abstract void DoWork();

        /// <summary>
        /// Only sets Status in this stub, whereas DNN's SchedulerClient.Progressing raises its
        /// ProcessProgressing event for the scheduler to handle.
        /// </summary>
        public void Progressing()
        {
            Status = "Progressing";
        }

        /// <summary>
        /// Takes the exception by value, marks the history item failed and adds its message as a
        /// log note; DNN's SchedulerClient.Errored takes the exception by ref and raises the
        /// ProcessErrored event.
        /// </summary>
        public void Errored(Exception exception)
        {
            Status = "Errored";
            ScheduleHistoryItem.Succeeded = false;
            if (exception != null) ScheduleHistoryItem.AddLogNote("EXCEPTION: " + exception.Message);
        }
    }

    // Runs every enabled dbo.Schedule row when its NextStart has come (checked once a minute), one at a time.
    public class SchedulingProvider
    {
        private static Timer _timer;
        private static int _running;

        public static void Start()
        {
            if (_timer == null) _timer = new Timer(_ => RunDueItems(), null, TimeSpan.FromMinutes(1), TimeSpan.FromMinutes(1));
        }

        public static void RunDueItems()
        {
            if (Interlocked.Exchange(ref _running, 1) == 1) return;
            try
            {
                foreach (DataRow row in Db.Table("SELECT * FROM dbo.Schedule WHERE Enabled = 1 AND (NextStart IS NULL OR NextStart <= now()) ORDER BY ScheduleID").Rows)
                    RunScheduleItem(Db.Int(row, "ScheduleID"), Db.Str(row, "TypeFullName"), Db.Int(row, "TimeLapse"), Db.Str(row, "TimeLapseMeasurement"));
            }
            catch (Exception exc)
            {
                Exceptions.Exceptions.LogException(exc);
            }
            finally { _running = 0; }
        }

        private static TimeSpan Lapse(int timeLapse, string measurement)
        {
            switch (measurement)
            {
                case "s": return TimeSpan.FromSeconds(timeLapse);
                case "h": return TimeSpan.FromHours(timeLapse);
                case "d": return TimeSpan.FromDays(timeLapse);
                default: return TimeSpan.FromMinutes(timeLapse);
            }
        }

        // Creates the client (its constructor takes the history item), runs it and records the run.
        public static ScheduleHistoryItem RunScheduleItem(int scheduleId, string typeFullName, int timeLapse, string timeLapseMeasurement)
        {
            var item = new ScheduleHistoryItem();
            try
            {
                var type = Framework.Reflection.CreateType(typeFullName);
                var client = (SchedulerClient)Activator.CreateInstance(type, item);
                client.ScheduleHistoryItem = item;
                client.DoWork();
            }
            catch (Exception exc)
            {
                item.Succeeded = false;
                item.AddLogNote("EXCEPTION: " + exc.Message);
                Exceptions.Exceptions.LogException(exc);
            }
            item.EndDate = DateTime.Now;
            var next = item.StartDate + Lapse(timeLapse, timeLapseMeasurement);
            Db.Execute("INSERT INTO dbo.ScheduleHistory (ScheduleID, StartDate, EndDate, Succeeded, LogNotes, NextStart, Server)" +
                       " VALUES (@ScheduleID, @StartDate, @EndDate, @Succeeded, @LogNotes, @NextStart, @Server)",
                "@ScheduleID", scheduleId, "@StartDate", item.StartDate, "@EndDate", item.EndDate, "@Succeeded", (short)(item.Succeeded ? 1 : 0),
                "@LogNotes", item.LogNotes, "@NextStart", next, "@Server", Environment.MachineName);
            Db.Execute("UPDATE dbo.Schedule SET NextStart = @NextStart WHERE ScheduleID = @ScheduleID", "@NextStart", next, "@ScheduleID", scheduleId);
            return item;
        }
    }

    // Named in web.config (system.web/httpModules): starts the scheduler with the application.
    public class SchedulerModule : System.Web.IHttpModule
    {
        public void Init(System.Web.HttpApplication context) => SchedulingProvider.Start();

        public void Dispose()
        {
        }
    }
}
