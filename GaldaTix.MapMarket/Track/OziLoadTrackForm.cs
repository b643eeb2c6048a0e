/*
 * A dialog that reads an Ozi track file in the background and writes its points to the market
 * database's coordinates table for a chosen agent or transport. Choosing a file starts the
 * BackgroundWorker. Its completion handler fills the info box and sets TrackLoaded, which enables
 * the load button. Loading first looks for existing coordinates of the same source over every
 * whole day the shifted track covers, and refuses if any are found. It then inserts every point
 * inside a single transaction. The hour offset is applied to the info text, the overlap check and
 * the inserted times alike.
 */
using System;
using System.Collections.Generic;
using System.Threading;
using System.ComponentModel;
using System.Drawing;
using System.Text;
using System.Windows.Forms;
using System.Data.SqlClient;
using System.Data;
using GaldaTix.MapMarket.Market;
using GaldaTix.Text;
using GaldaTix.MapMarket.Properties;
using GaldaTix.Controls.MapView;
using GaldaTix.Internal;

namespace GaldaTix.MapMarket.Track
{
	public class OziLoadTrackForm : Form
	{
		public OziLoadTrackForm(MainForm mainForm)
		{
			this.mainForm = mainForm;

			InitializeComponent();
		}

		#region Properties

		/// <summary>
		/// The load button follows this flag, so it can be pressed only after a non-empty track has
		/// been read.
		/// </summary>
		public bool TrackLoaded
		{
			get { return trackLoaded; }
			set
			{
				trackLoaded = value;
				btnLoad.Enabled = value;
				Application.DoEvents();
			}
		}

		#endregion

		#region Events handlers

		private void OziLoadTrackForm_Load(object sender, EventArgs e)
		{
			// Setting the index raises SelectedIndexChanged, which binds the source list and saves
			// the choice back to the settings.
			cbxSourceType.SelectedIndex = Settings.Default.OziLoadTrackFormSourceType;

			SetTrackInfo("");
			TrackLoaded = false;
		}

		private void btnTrackFileNameBrowse_Click(object sender, EventArgs e)
		{
			if (ofdOziTrackChoose.ShowDialog(this) != DialogResult.OK)
				return;

			txtTrackFileName.Text = System.IO.Path.GetFileName(ofdOziTrackChoose.FileName);
			Application.DoEvents();

			// RunWorkerAsync throws while the worker is busy, so any running read is cancelled and
			// awaited first.
			if (backgroundTrackLoader.IsBusy)
			{
				backgroundTrackLoader.CancelAsync();
				WaitBackgroundWork();
			}
			TrackLoaded = false;
			SetTrackInfo(string.Format("Читается{0}{1}", Environment.NewLine, txtTrackFileName.Text));
			// Must be set before RunWorkerAsync, because DoWork reads it on the worker thread.
			trackFileName = ofdOziTrackChoose.FileName;
			backgroundTrackLoader.RunWorkerAsync();
		}

		private void btnLoad_Click(object sender, EventArgs e)
		{
			// This runs only when the button is enabled, and that requires a non-empty track, so
			// the index 0 and last-index accesses below have data.
			MapViewTrackPoint[] tm = oziTrack.Track;
			if (!CheckCanLoad(tm))
				return;

			if (!LoadTrackToMarket(tm))
				return;

			InfoBox.Show("Трек загружен.");
			Close();
		}

		private void cbxSourceType_SelectedIndexChanged(object sender, EventArgs e)
		{
			FillSource();
			Settings.Default.OziLoadTrackFormSourceType = cbxSourceType.SelectedIndex;
		}

		#endregion

		private readonly OziTrack oziTrack = new OziTrack();

		#region BackgroundWorker Events Handlers

		/// <summary>
		/// The exception is thrown on the worker thread and arrives in RunWorkerCompleted as
		/// e.Error.
		/// </summary>
		private void backgroundTrackLoader_DoWork(object sender, DoWorkEventArgs e)
		{
			if (!oziTrack.Read(trackFileName))
				throw oziTrack.ReadException;
		}

		private void backgroundTrackLoader_RunWorkerCompleted(object sender, RunWorkerCompletedEventArgs e)
		{
			// Checks run in this order: error, then cancellation, then an empty track. Only a
			// track that passes all three sets TrackLoaded.
			if (e.Error != null)
			{
				SetTrackInfo(string.Format("Ошибка чтения:{0}{1}", Environment.NewLine, e.Error.Message));
				return;
			}

			if (e.Cancelled)
				return;

			if (oziTrack.Track.Length == 0)
			{
				SetTrackInfo("Пустой трек.");
				return;
			}

			TrackLoaded = true;
			SetTrackInfo(BuildTrackInfo());
		}

		#endregion

		/// <summary>
		/// Shows the times of the first and last points, followed by their shifted values. For
		/// example, with an offset of +3 a first time of 10:00 is shown with 13:00 in parentheses.
		/// </summary>
		private string BuildTrackInfo()
		{
			DateTime first = oziTrack.Track[0].Time;
			DateTime last = oziTrack.Track[oziTrack.Track.Length - 1].Time;

			StringBuilder sb = new StringBuilder();
			sb.AppendFormat("Начальное время: {0}", Utils.DateTimeToString(first));
			if (nudTimeHourOffset.Value != 0)
				sb.AppendFormat(" ({0})", Utils.DateTimeToString(first.AddHours((int)nudTimeHourOffset.Value)));
			sb.AppendLine();
			sb.AppendFormat("Конечное время: {0}", Utils.DateTimeToString(last));
			if (nudTimeHourOffset.Value != 0)
				sb.AppendFormat(" ({0})", Utils.DateTimeToString(last.AddHours((int)nudTimeHourOffset.Value)));
			sb.AppendLine();
			sb.AppendFormat("Число точек: {0}", oziTrack.Track.Length).AppendLine();
			return sb.ToString();
		}

		private void OziLoadTrackForm_FormClosing(object sender, FormClosingEventArgs e)
		{
			WaitBackgroundWork();
		}

		private void nudTimeHourOffset_ValueChanged(object sender, EventArgs e)
		{
			if (TrackLoaded)
				SetTrackInfo(BuildTrackInfo());
		}

		/// <summary>
		/// Pumps messages while waiting, so the completion posted to the UI thread can run and
		/// IsBusy can become false.
		/// </summary>
		private void WaitBackgroundWork()
		{
			while (backgroundTrackLoader.IsBusy)
			{
				Application.DoEvents();
				Thread.Sleep(1);
			}
		}

		private bool CheckCanLoad(MapViewTrackPoint[] track)
		{
			string sourceType = (cbxSourceType.SelectedIndex == 0 ? "[Код торгового агента]" : "[Код транспорта]");
			int sourceId = GetSourceId();

			// The checked range runs from the start of the first shifted day to the end of the
			// last shifted day. For example, with an offset of +2, a point at 23:30 moves to 01:30
			// on the next day.
			DateTime firstDay = Utils.StartOfDay(track[0].Time.AddHours((int)nudTimeHourOffset.Value));
			DateTime lastDay = Utils.EndOfDay(track[track.Length - 1].Time.AddHours((int)nudTimeHourOffset.Value));
			try
			{
				DataTable dt = new DataTable();
				using (SqlCommand cmd = mainForm.MarketDB.Connection.CreateCommand())
				{
					// The column name is chosen from the source type and built into the text,
					// while the id and dates are passed as parameters.
					cmd.CommandText = "SELECT * FROM [Координаты коммуникаторов] WITH (NOLOCK) WHERE" +
					                  " ([Время записи] BETWEEN @firstDay AND @lastDay)" + " AND (" + sourceType + " = @sourceId)";
					cmd.Parameters.Add("@firstDay", SqlDbType.DateTime).Value = firstDay;
					cmd.Parameters.Add("@lastDay", SqlDbType.DateTime).Value = lastDay;
					cmd.Parameters.Add("@sourceId", SqlDbType.Int).Value = sourceId;
					using (SqlDataAdapter adapter = new SqlDataAdapter(cmd))
						adapter.Fill(dt);
				}

				// Any existing row for the same source in the range blocks loading. A database
				// error shows an error box and also returns false.
				bool result = dt.Rows.Count == 0;
				if (!result)
					WarningBoxCrossTrack();
				return result;
			}
			catch (Exception ex)
			{
				ErrorLoadBox(ex);
				return false;
			}
		}

		private void WarningBoxCrossTrack()
		{
			WarningBox.Show("Обнаружено пересечение треков между загружаемым и существующим треком в базе Маркета!\nЗагрузка не возможна.");
		}

		private void ErrorLoadBox(Exception ex)
		{
			ErrorBox.Show(ex, "Ошибка загрузки трека.");
		}

		/// <summary>
		/// Index 0 means the selected item is an Agent; any other index means it is a Transport.
		/// </summary>
		private int GetSourceId()
		{
			if (cbxSourceType.SelectedIndex == 0)
				return (cbxSource.SelectedItem as Agent).Код_торгового_агента;
			else
				return (cbxSource.SelectedItem as Transport).Код_транспорта;
		}

		private bool LoadTrackToMarket(MapViewTrackPoint[] track)
		{
			// Only one of the two ids is the real source; the other is written as 0.
			int agentId = (cbxSourceType.SelectedIndex == 0 ? GetSourceId() : 0);
			int transportId = (cbxSourceType.SelectedIndex != 0 ? GetSourceId() : 0);
			int hourOffset = (int)nudTimeHourOffset.Value;

			SqlTransaction trx = null;
			try
			{
				trx = mainForm.MarketDB.Connection.BeginTransaction("load track");
				using (SqlCommand cmd = mainForm.MarketDB.Connection.CreateCommand())
				{
					cmd.Transaction = trx;

					StringBuilder sb = new StringBuilder();
					sb.Append("INSERT INTO [Координаты коммуникаторов] ");
					sb.Append(
						"([Код коммуникатора], [Время записи], Latitude, Longitude, Смещение, [Код торгового агента], [Код транспорта]) ");
					sb.Append("VALUES(0, @time, @lat, @long, @shift, @agentId, @transportId)");
					cmd.CommandText = sb.ToString();

					// prevDate starts at DateTime.MinValue, so for the first point the date
					// comparison normally fails and shift is 0.
					DateTime prevDate = DateTime.MinValue;
					for (int i = 0; i < track.Length; ++i)
					{
						DateTime time = track[i].Time.AddHours(hourOffset);
						// The distance to the previous point is recorded only when both points
						// share a shifted date. For example, points at 23:59 and 00:01 the next
						// day give the second point a shift of 0.
						double shift = ((time.Date == prevDate) ?
							Utils.Distance(track[i - 1].GeoPoint.Lat, track[i - 1].GeoPoint.Long, 
							track[i].GeoPoint.Lat, track[i].GeoPoint.Long) : 0);
						prevDate = time.Date;

						// One command is reused for all points, so the previous point's parameters
						// are cleared before each insert.
						cmd.Parameters.Clear();
						cmd.Parameters.Add("@time", SqlDbType.DateTime).Value = time;
						cmd.Parameters.AddWithValue("@lat", track[i].GeoPoint.Lat);
						cmd.Parameters.AddWithValue("@long", track[i].GeoPoint.Long);
						cmd.Parameters.Add("@shift", SqlDbType.Float).Value = shift;
						cmd.Parameters.Add("@agentId", SqlDbType.Int).Value = agentId;
						cmd.Parameters.Add("@transportId", SqlDbType.Int).Value = transportId;
						cmd.ExecuteNonQuery();
					}
				}
				trx.Commit();
				return true;
			}
			catch (Exception ex)
			{
				// Any failed insert rolls back every point. Errors from the rollback itself are
				// ignored, and the original exception is shown.
				if (trx != null)
				{ 
					try
					{
						trx.Rollback("load track");
						trx.Dispose();
					}
					catch{}
				}
				ErrorLoadBox(ex);
				return false;
			}
		}

		private void SetTrackInfo(string text)
		{
			txtTrackInfo.Text = text;
			Application.DoEvents();
		}

		/// <summary>
		/// Binds the source list to the agent or transport table from the main form and names the
		/// column to display.
		/// </summary>
		private void FillSource()
		{
			if (cbxSourceType.SelectedIndex == 0)
			{
				cbxSource.DataSource = mainForm._agentTable;
				cbxSource.DisplayMember = "ФИО агента";
			}
			else
			{
				cbxSource.DataSource = mainForm._transportTable;
				cbxSource.DisplayMember = "Номер транспорта";
			}
		}

		#region Загрузка UI

		protected override void Dispose(bool disposing)
		{
			if (disposing && (components != null))
				components.Dispose();
			base.Dispose(disposing);
		}

		private void InitializeComponent()
		{
			ofdOziTrackChoose = new OpenFileDialog();
			label1 = new Label();
			txtTrackFileName = new TextBox();
			btnTrackFileNameBrowse = new Button();
			label2 = new Label();
			cbxSourceType = new ComboBox();
			label3 = new Label();
			cbxSource = new ComboBox();
			label4 = new Label();
			nudTimeHourOffset = new NumericUpDown();
			btnCancel = new Button();
			btnLoad = new Button();
			label5 = new Label();
			txtTrackInfo = new TextBox();
			backgroundTrackLoader = new BackgroundWorker();
			((ISupportInitialize)nudTimeHourOffset).BeginInit();
			SuspendLayout();
			// 
			// ofdOziTrackChoose
			// 
			ofdOziTrackChoose.Filter = "Ozi трек (*.plt)|*.plt";
			ofdOziTrackChoose.Title = "Выбор Ozi трека";
			// 
			// label1
			// 
			label1.AutoSize = true;
			label1.Location = new Point(12, 9);
			label1.Name = "label1";
			label1.Size = new Size(51, 13);
			label1.TabIndex = 0;
			label1.Text = "Ozi трек:";
			// 
			// txtTrackFileName
			// 
			txtTrackFileName.Anchor = AnchorStyles.Top | AnchorStyles.Left | AnchorStyles.Right;
			txtTrackFileName.BackColor = SystemColors.Window;
			txtTrackFileName.Location = new Point(12, 25);
			txtTrackFileName.Name = "txtTrackFileName";
			txtTrackFileName.ReadOnly = true;
			txtTrackFileName.Size = new Size(248, 20);
			txtTrackFileName.TabIndex = 1;
			// 
			// btnTrackFileNameBrowse
			// 
			btnTrackFileNameBrowse.Anchor = AnchorStyles.Top | AnchorStyles.Right;
			btnTrackFileNameBrowse.Location = new Point(266, 23);
			btnTrackFileNameBrowse.Name = "btnTrackFileNameBrowse";
			btnTrackFileNameBrowse.Size = new Size(75, 23);
			btnTrackFileNameBrowse.TabIndex = 2;
			btnTrackFileNameBrowse.Text = "...";
			btnTrackFileNameBrowse.UseVisualStyleBackColor = true;
			btnTrackFileNameBrowse.Click += btnTrackFileNameBrowse_Click;
			// 
			// label2
			// 
			label2.AutoSize = true;
			label2.Location = new Point(12, 48);
			label2.Name = "label2";
			label2.Size = new Size(84, 13);
			label2.TabIndex = 0;
			label2.Text = "Тип источника:";
			// 
			// cbxSourceType
			// 
			cbxSourceType.Anchor = AnchorStyles.Top | AnchorStyles.Left | AnchorStyles.Right;
			cbxSourceType.DropDownStyle = ComboBoxStyle.DropDownList;
			cbxSourceType.FormattingEnabled = true;
			cbxSourceType.Items.AddRange(new object[] { "Торговый агент", "Транспорт" });
			cbxSourceType.Location = new Point(12, 64);
			cbxSourceType.Name = "cbxSourceType";
			cbxSourceType.Size = new Size(329, 21);
			cbxSourceType.TabIndex = 3;
			cbxSourceType.SelectedIndexChanged += cbxSourceType_SelectedIndexChanged;
			// 
			// label3
			// 
			label3.AutoSize = true;
			label3.Location = new Point(12, 88);
			label3.Name = "label3";
			label3.Size = new Size(58, 13);
			label3.TabIndex = 0;
			label3.Text = "Источник:";
			// 
			// cbxSource
			// 
			cbxSource.Anchor = AnchorStyles.Top | AnchorStyles.Left | AnchorStyles.Right;
			cbxSource.DropDownStyle = ComboBoxStyle.DropDownList;
			cbxSource.FormattingEnabled = true;
			cbxSource.Location = new Point(12, 104);
			cbxSource.Name = "cbxSource";
			cbxSource.Size = new Size(329, 21);
			cbxSource.TabIndex = 3;
			// 
			// label4
			// 
			label4.AutoSize = true;
			label4.Location = new Point(12, 128);
			label4.Name = "label4";
			label4.Size = new Size(137, 13);
			label4.TabIndex = 0;
			label4.Text = "Смещение времени (час):";
			// 
			// nudTimeHourOffset
			// 
			nudTimeHourOffset.Location = new Point(15, 144);
			nudTimeHourOffset.Maximum = 5;
			nudTimeHourOffset.Minimum = -5;
			nudTimeHourOffset.Name = "nudTimeHourOffset";
			nudTimeHourOffset.Size = new Size(48, 20);
			nudTimeHourOffset.TabIndex = 4;
			nudTimeHourOffset.ValueChanged += nudTimeHourOffset_ValueChanged;
			// 
			// btnCancel
			// 
			btnCancel.Anchor = AnchorStyles.Bottom | AnchorStyles.Left;
			btnCancel.DialogResult = DialogResult.Cancel;
			btnCancel.Location = new Point(182, 251);
			btnCancel.Margin = new Padding(6);
			btnCancel.Name = "btnCancel";
			btnCancel.Size = new Size(75, 23);
			btnCancel.TabIndex = 2;
			btnCancel.Text = "Отмена";
			btnCancel.UseVisualStyleBackColor = true;
			// 
			// btnLoad
			// 
			btnLoad.Anchor = AnchorStyles.Bottom | AnchorStyles.Right;
			btnLoad.Location = new Point(95, 251);
			btnLoad.Margin = new Padding(6);
			btnLoad.Name = "btnLoad";
			btnLoad.Size = new Size(75, 23);
			btnLoad.TabIndex = 2;
			btnLoad.Text = "Загрузить";
			btnLoad.UseVisualStyleBackColor = true;
			btnLoad.Click += btnLoad_Click;
			// 
			// label5
			// 
			label5.AutoSize = true;
			label5.Location = new Point(12, 167);
			label5.Name = "label5";
			label5.Size = new Size(117, 13);
			label5.TabIndex = 0;
			label5.Text = "Информация о треке:";
			// 
			// txtTrackInfo
			// 
			txtTrackInfo.Anchor = AnchorStyles.Top | AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right;
			txtTrackInfo.BackColor = SystemColors.Window;
			txtTrackInfo.ForeColor = SystemColors.WindowText;
			txtTrackInfo.Location = new Point(15, 183);
			txtTrackInfo.Multiline = true;
			txtTrackInfo.Name = "txtTrackInfo";
			txtTrackInfo.ReadOnly = true;
			txtTrackInfo.Size = new Size(326, 59);
			txtTrackInfo.TabIndex = 5;
			// 
			// backgroundTrackLoader
			// 
			backgroundTrackLoader.WorkerSupportsCancellation = true;
			backgroundTrackLoader.DoWork += backgroundTrackLoader_DoWork;
			backgroundTrackLoader.RunWorkerCompleted += backgroundTrackLoader_RunWorkerCompleted;
			// 
			// OziLoadTrackForm
			// 
			AutoScaleDimensions = new SizeF(6F, 13F);
			AutoScaleMode = AutoScaleMode.Font;
			BackColor = Color.FromArgb(192, 220, 192);
			CancelButton = btnCancel;
			ClientSize = new Size(353, 286);
			Controls.Add(txtTrackInfo);
			Controls.Add(nudTimeHourOffset);
			Controls.Add(cbxSource);
			Controls.Add(cbxSourceType);
			Controls.Add(btnLoad);
			Controls.Add(btnCancel);
			Controls.Add(btnTrackFileNameBrowse);
			Controls.Add(txtTrackFileName);
			Controls.Add(label5);
			Controls.Add(label4);
			Controls.Add(label3);
			Controls.Add(label2);
			Controls.Add(label1);
			FormBorderStyle = FormBorderStyle.FixedDialog;
			Name = "OziLoadTrackForm";
			ShowInTaskbar = false;
			StartPosition = FormStartPosition.CenterParent;
			Text = "Загрузка Ozi трека";
			Load += OziLoadTrackForm_Load;
			FormClosing += OziLoadTrackForm_FormClosing;
			((ISupportInitialize)nudTimeHourOffset).EndInit();
			ResumeLayout(false);
			PerformLayout();
		}

		private IContainer components;
		private OpenFileDialog ofdOziTrackChoose;
		private Label label1;
		private TextBox txtTrackFileName;
		private Button btnTrackFileNameBrowse;
		private Label label2;
		private ComboBox cbxSourceType;
		private Label label3;
		private ComboBox cbxSource;
		private Label label4;
		private NumericUpDown nudTimeHourOffset;
		private Button btnCancel;
		private Button btnLoad;
		private Label label5;
		private TextBox txtTrackInfo;
		private BackgroundWorker backgroundTrackLoader;

		#endregion

		/// <summary>
		/// Provides the database connection and the agent and transport tables.
		/// </summary>
		private readonly MainForm mainForm;
		private string trackFileName;
		private bool trackLoaded;
	}
}
