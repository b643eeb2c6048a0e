/*
 * Lets the user narrow a set of weekdays. Only the days passed to the constructor get enabled,
 * pre-checked boxes, and each change of a box's check state is mirrored into a list the caller
 * reads through DstWeekDays. The Russian day names matched in InitWeekDayCheckBoxes must stay
 * identical to the strings each CheckedChanged handler passes.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Windows.Forms;

using GaldaTix.MapMarket.Properties;

namespace GaldaTix.MapMarket
{
  public partial class AgentScheduleWeekDayChooseForm : Form
  {
    /// <summary>
    /// Holds the checked days in the order they were checked. It is filled only by
    /// UpdateDstWeekDays, starting with the checks made during construction.
    /// </summary>
    private readonly List<string> dstWeekDays = new List<string>();

    /// <summary>
    /// Простой конструктор
    /// </summary>
    /// <param name="srcWeekDays">в этих днях доступен выбор</param>
    public AgentScheduleWeekDayChooseForm(IEnumerable<string> srcWeekDays)
    {
      this.InitializeComponent();

      this.понедельникLabel.BackColor = Settings.Default.ЦветПонедельник;
      this.вторникLabel.BackColor = Settings.Default.ЦветВторник;
      this.средаLabel.BackColor = Settings.Default.ЦветСреда;
      this.четвергLabel.BackColor = Settings.Default.ЦветЧетверг;
      this.пятницаLabel.BackColor = Settings.Default.ЦветПятница;
      this.субботаLabel.BackColor = Settings.Default.ЦветСуббота;
      this.воскресеньеLabel.BackColor = Settings.Default.ЦветВоскресенье;

      // This runs after InitializeComponent, so the boxes and their CheckedChanged handlers
      // already exist. Checking a box here fires its handler, so dstWeekDays starts equal to the
      // source days: source {Пятница, Понедельник} gives [Пятница, Понедельник].
      this.InitWeekDayCheckBoxes(srcWeekDays);
    }

    /// <summary>
    /// Сообщение для отображения
    /// </summary>
    public string Message
    {
      get { return textLabel.Text; }
      set { textLabel.Text = value; }
    }

    public ReadOnlyCollection<string> DstWeekDays
    {
      // This is a read-only view over the live list, so a value read before the dialog closes
      // still follows later check changes.
      get { return dstWeekDays.AsReadOnly(); }
    }

    private void InitWeekDayCheckBoxes(IEnumerable<string> srcWeekDays)
    {
      // Days absent from the source stay disabled and unchecked as InitializeComponent leaves
      // them, so the user can only drop or restore source days. A repeated name sets Checked to
      // true again, which raises no CheckedChanged and adds no duplicate.
      foreach (var weekDay in srcWeekDays)
      {
        switch (weekDay)
        {
          case "Понедельник":
            понедельникCheckBox.Enabled = true;
            понедельникCheckBox.Checked = true;
            break;

          case "Вторник":
            вторникCheckBox.Enabled = true;
            вторникCheckBox.Checked = true;
            break;

          case "Среда":
            средаCheckBox.Enabled = true;
            средаCheckBox.Checked = true;
            break;

          case "Четверг":
            четвергCheckBox.Enabled = true;
            четвергCheckBox.Checked = true;
            break;

          case "Пятница":
            пятницаCheckBox.Enabled = true;
            пятницаCheckBox.Checked = true;
            break;

          case "Суббота":
            субботаCheckBox.Enabled = true;
            субботаCheckBox.Checked = true;
            break;

          case "Воскресенье":
            воскресеньеCheckBox.Enabled = true;
            воскресеньеCheckBox.Checked = true;
            break;

          default:
            // Boxes handled before the unknown name stay enabled and checked when this throws.
            throw new ArgumentException(string.Format("Неизвестный день недели '{0}'", weekDay), "srcWeekDays");
        }
      }
    }

    private void UpdateDstWeekDays(CheckBox checkBox, string weekDay)
    {
      if (checkBox.Checked)
      {
        dstWeekDays.Add(weekDay);
        return;
      }

      // Remove does nothing if the day is absent. Re-checking a day appends it at the end, so the
      // list order can differ from weekday order.
      dstWeekDays.Remove(weekDay);
    }

    private void понедельникCheckBox_CheckedChanged(object sender, EventArgs e)
    {
      UpdateDstWeekDays(понедельникCheckBox, "Понедельник");
    }

    private void вторникCheckBox_CheckedChanged(object sender, EventArgs e)
    {
      UpdateDstWeekDays(вторникCheckBox, "Вторник");
    }

    private void средаCheckBox_CheckedChanged(object sender, EventArgs e)
    {
      UpdateDstWeekDays(средаCheckBox, "Среда");
    }

    private void четвергCheckBox_CheckedChanged(object sender, EventArgs e)
    {
      UpdateDstWeekDays(четвергCheckBox, "Четверг");
    }

    private void пятницаCheckBox_CheckedChanged(object sender, EventArgs e)
    {
      UpdateDstWeekDays(пятницаCheckBox, "Пятница");
    }

    private void субботаCheckBox_CheckedChanged(object sender, EventArgs e)
    {
      UpdateDstWeekDays(субботаCheckBox, "Суббота");
    }

    private void воскресеньеCheckBox_CheckedChanged(object sender, EventArgs e)
    {
      UpdateDstWeekDays(воскресеньеCheckBox, "Воскресенье");
    }
  }
}
