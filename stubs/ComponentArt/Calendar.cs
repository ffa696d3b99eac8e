// Stand-in for ComponentArt.Web.UI.Calendar (commercial control, not to be had): a date box (Picker) or a calendar
// (optionally a popup) over the browser's date input; the chosen date posts as <ClientID>_selecteddates = yyyy.M.d.0.0.0.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Text.RegularExpressions;
using System.Web.UI;

namespace ComponentArt.Web.UI
{
    public enum CalendarControlType { Calendar, Picker }

    public class Calendar : CaControl
    {
        public static readonly DateTime MinDateTime = DateTime.MinValue;
        public static readonly DateTime MaxDateTime = DateTime.MaxValue.Date;

        DateTime _selectedDate;
        bool _dateSet;

        public CalendarControlType ControlType { get; set; }

        /// <summary>A popup calendar stays hidden until the client shows it.</summary>
        public bool PopUp { get; set; }

        /// <summary>Client id of the element the popup opens next to.</summary>
        public string PopUpExpandControlId { get; set; }

        /// <summary>On a picker: ID of its popup calendar; the two know each other on the client.</summary>
        public string AssociatedCalendarId { get; set; }

        public DateTime MinDate { get; set; } = MinDateTime;
        public DateTime MaxDate { get; set; } = MaxDateTime;

        string DateField => ClientObjectId + "_selecteddates";

        /// <summary>The date set in code, else the date posted back, else the date of the last request (kept in view
        /// state while the calendar was not shown), else DateTime.MinValue (no date).</summary>
        public DateTime SelectedDate
        {
            get
            {
                if (!_dateSet && Page != null && Page.IsPostBack)
                {
                    string posted = PostedValue(DateField);
                    var m = Regex.Match(posted ?? "", @"^(\d+)\.(\d+)\.(\d+)");
                    if (m.Success)
                        _selectedDate = new DateTime(int.Parse(m.Groups[1].Value), int.Parse(m.Groups[2].Value), int.Parse(m.Groups[3].Value));
                    else if (posted == null && ViewState["SelectedDate"] is DateTime kept)
                        _selectedDate = kept;
                }
                return _selectedDate;
            }
            set
            {
                _selectedDate = value;
                _dateSet = true;
                ViewState["SelectedDate"] = value;
            }
        }

        protected override void Render(HtmlTextWriter w)
        {
            DateTime date = SelectedDate;
            bool popup = PopUp && ControlType == CalendarControlType.Calendar;
            AddCommonAttributes(w, ControlType == CalendarControlType.Picker ? "ca-calendar ca-picker" : popup ? "ca-calendar ca-popup" : "ca-calendar");
            if (popup) w.AddStyleAttribute(HtmlTextWriterStyle.Display, "none");
            w.RenderBeginTag(HtmlTextWriterTag.Span);
            w.AddAttribute(HtmlTextWriterAttribute.Type, "date");
            w.AddAttribute(HtmlTextWriterAttribute.Value, date == DateTime.MinValue ? "" : date.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture));
            w.AddAttribute("min", MinDate.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture));
            w.AddAttribute("max", MaxDate.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture));
            w.RenderBeginTag(HtmlTextWriterTag.Input);
            w.RenderEndTag();
            WriteHidden(w, DateField, DateField, date == DateTime.MinValue ? "" : date.ToString("yyyy.M.d.0.0.0", CultureInfo.InvariantCulture));
            w.RenderEndTag();
            WriteInit(w, "Calendar", new Dictionary<string, object>
            {
                ["popup"] = popup,
                ["expander"] = PopUpExpandControlId,
                ["associated"] = (FindNear(AssociatedCalendarId) as Calendar)?.ClientObjectId
            });
        }
    }
}
