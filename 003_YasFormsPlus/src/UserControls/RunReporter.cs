/*
 * Shows the outcome of an automated simulation run of a monitored game in three read-only grids: a
 * per-case list, a per emitter-collector summary and resource utilization. StartMonitoring must
 * come first. It attaches the reporter and case counters to a game. Without a monitored game
 * CanReport is false and Report does nothing. Report clears the grids, rebuilds the tables from
 * the reporter using the checkbox filters, binds them and writes a status message to a notice
 * label whose visibility follows its text. The heights of the report groups are recomputed
 * whenever the panel size or a group's visibility changes.
 */
using System;
using System.Windows.Forms;
using System.Data;
using System.ComponentModel;
using BaseControls;
using PNML;
using PNMLTokenGame;
using PNMLUtilities;
namespace YasFormsPlus.UserControls
{
public class RunReporter : UserControl
{

#region statics

#endregion statics

#region fields
	/// <summary>
	/// Filter settings mirrored by the checkboxes; outside experimental mode all three are forced
	/// back to true, and _showCaseList starts false so the case list is hidden at first.
	/// </summary>
	private bool _onlyEmitterToCollector=true;
	private bool _onlyComplete=true;
	private bool _showCaseList;
	private bool _averageTotals=true;
	/// <summary>
	/// Tables built by generateGameReports and bound by fillDataGrids; emptyReports resets all
	/// three to null.
	/// </summary>
	private DataTable _latestReportAggregated;
	private DataTable _latestReportByCase;
	private DataTable _latestReportOnResources;
	private readonly PNMLGameReporter _gameReporter=new PNMLGameReporter();
	private PNMLNrCompletedCasesReporter _completedCasesReporter;
	private PNMLNrGeneratedCasesReporter _generatedCasesReporter;
	private CheckBox cbOnlyEmitterToCollector;
	private CheckBox cbOnlyComplete;
	private GroupBox gbRunReport;
	private CheckBox cbAverageTotals;
	private GroupBox gbReportByCase;
	private GroupBox gbReportAggregated;
	private GroupBox gbReportResources;
	private Panel pnReports;
	private Splitter splReports;
	private Panel pnBottomHalf;
	private Splitter splReports2;
	private GroupBox gbWarningNoReport;
	private Label lbWarningNoReport;
	private IContainer components;
	private CurrentSimulationCounts ucCurrentSimulationCounts;
	private AutoResizingDataGrid dgReportByCase;
	private AutoResizingDataGrid dgReportAggregated;
	private CheckBox cbShowCaseList;
	private AutoResizingDataGrid dgReportOnResources;
#endregion fields


#region Boot and destroy

	public RunReporter():base()
	{
		InitializeComponent();
		myInitialize();
	}

	protected override void Dispose( bool disposing )
	{
		if( disposing )
		{
			if(components != null){
				components.Dispose();
			}
		}
		base.Dispose( disposing );
	}

	[System.Diagnostics.DebuggerStepThrough]
	private void InitializeComponent()
	{
		this.components = new System.ComponentModel.Container();
		this.dgReportByCase = new BaseControls.AutoResizingDataGrid(components);
		this.dgReportAggregated = new BaseControls.AutoResizingDataGrid(components);
		this.cbShowCaseList = new System.Windows.Forms.CheckBox();
		this.cbOnlyEmitterToCollector = new System.Windows.Forms.CheckBox();
		this.cbOnlyComplete = new System.Windows.Forms.CheckBox();
		this.gbRunReport = new System.Windows.Forms.GroupBox();
		this.gbWarningNoReport = new System.Windows.Forms.GroupBox();
		this.lbWarningNoReport = new System.Windows.Forms.Label();
		this.pnReports = new System.Windows.Forms.Panel();
		this.splReports = new System.Windows.Forms.Splitter();
		this.pnBottomHalf = new System.Windows.Forms.Panel();
		this.splReports2 = new System.Windows.Forms.Splitter();
		this.gbReportByCase = new System.Windows.Forms.GroupBox();
		this.gbReportResources = new System.Windows.Forms.GroupBox();
		this.dgReportOnResources = new BaseControls.AutoResizingDataGrid(components);
		this.gbReportAggregated = new System.Windows.Forms.GroupBox();
		this.cbAverageTotals = new System.Windows.Forms.CheckBox();
		this.ucCurrentSimulationCounts = new YasFormsPlus.UserControls.CurrentSimulationCounts();
		((System.ComponentModel.ISupportInitialize)(this.dgReportByCase)).BeginInit();
		((System.ComponentModel.ISupportInitialize)(this.dgReportAggregated)).BeginInit();
		this.gbRunReport.SuspendLayout();
		this.gbWarningNoReport.SuspendLayout();
		this.pnReports.SuspendLayout();
		this.pnBottomHalf.SuspendLayout();
		this.gbReportByCase.SuspendLayout();
		this.gbReportResources.SuspendLayout();
		((System.ComponentModel.ISupportInitialize)(this.dgReportOnResources)).BeginInit();
		this.gbReportAggregated.SuspendLayout();
		this.SuspendLayout();
		// 
		// dgReportByCase
		// 
		this.dgReportByCase.BackgroundColor = System.Drawing.SystemColors.Control;
		this.dgReportByCase.BorderStyle = System.Windows.Forms.BorderStyle.None;
		this.dgReportByCase.CaptionBackColor = System.Drawing.SystemColors.Control;
		this.dgReportByCase.CaptionFont = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
		this.dgReportByCase.CaptionForeColor = System.Drawing.SystemColors.ControlText;
		this.dgReportByCase.CaptionText = "by case:";
		this.dgReportByCase.CaptionVisible = false;
		this.dgReportByCase.CausesValidation = false;
		this.dgReportByCase.DataMember = "";
		this.dgReportByCase.Dock = System.Windows.Forms.DockStyle.Fill;
		this.dgReportByCase.HeaderForeColor = System.Drawing.SystemColors.ControlText;
		this.dgReportByCase.Location = new System.Drawing.Point(3, 16);
		this.dgReportByCase.Name = "dgReportByCase";
		this.dgReportByCase.ParentRowsVisible = false;
		this.dgReportByCase.ReadOnly = true;
		this.dgReportByCase.RowHeadersVisible = false;
		this.dgReportByCase.Size = new System.Drawing.Size(598, 123);
		this.dgReportByCase.TabIndex = 0;
		this.dgReportByCase.DataSourceChanged += new System.EventHandler(this.dgReportByCase_DataSourceChanged);
		// 
		// dgReportAggregated
		// 
		this.dgReportAggregated.BackgroundColor = System.Drawing.SystemColors.Control;
		this.dgReportAggregated.BorderStyle = System.Windows.Forms.BorderStyle.None;
		this.dgReportAggregated.CaptionBackColor = System.Drawing.SystemColors.Control;
		this.dgReportAggregated.CaptionFont = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
		this.dgReportAggregated.CaptionForeColor = System.Drawing.SystemColors.ControlText;
		this.dgReportAggregated.CaptionText = "aggregated:";
		this.dgReportAggregated.CaptionVisible = false;
		this.dgReportAggregated.CausesValidation = false;
		this.dgReportAggregated.DataMember = "";
		this.dgReportAggregated.Dock = System.Windows.Forms.DockStyle.Fill;
		this.dgReportAggregated.HeaderForeColor = System.Drawing.SystemColors.ControlText;
		this.dgReportAggregated.Location = new System.Drawing.Point(3, 16);
		this.dgReportAggregated.Name = "dgReportAggregated";
		this.dgReportAggregated.ParentRowsVisible = false;
		this.dgReportAggregated.ReadOnly = true;
		this.dgReportAggregated.RowHeadersVisible = false;
		this.dgReportAggregated.Size = new System.Drawing.Size(598, 85);
		this.dgReportAggregated.TabIndex = 9;
		// 
		// cbShowCaseList
		// 
		this.cbShowCaseList.Location = new System.Drawing.Point(24, 24);
		this.cbShowCaseList.Name = "cbShowCaseList";
		this.cbShowCaseList.Size = new System.Drawing.Size(104, 16);
		this.cbShowCaseList.TabIndex = 1;
		this.cbShowCaseList.Text = "show case list";
		this.cbShowCaseList.CheckedChanged += new System.EventHandler(this.cbShowCaseList_CheckedChanged);
		// 
		// cbOnlyEmitterToCollector
		// 
		this.cbOnlyEmitterToCollector.Location = new System.Drawing.Point(136, 24);
		this.cbOnlyEmitterToCollector.Name = "cbOnlyEmitterToCollector";
		this.cbOnlyEmitterToCollector.Size = new System.Drawing.Size(152, 16);
		this.cbOnlyEmitterToCollector.TabIndex = 2;
		this.cbOnlyEmitterToCollector.Text = "only emitters -> collectors";
		this.cbOnlyEmitterToCollector.CheckedChanged += new System.EventHandler(this.cbOnlyEmitterToCollector_CheckedChanged);
		// 
		// cbOnlyComplete
		// 
		this.cbOnlyComplete.Location = new System.Drawing.Point(136, 40);
		this.cbOnlyComplete.Name = "cbOnlyComplete";
		this.cbOnlyComplete.Size = new System.Drawing.Size(152, 16);
		this.cbOnlyComplete.TabIndex = 3;
		this.cbOnlyComplete.Text = "only use complete cases";
		this.cbOnlyComplete.CheckedChanged += new System.EventHandler(this.cbOnlyComplete_CheckedChanged);
		// 
		// gbRunReport
		// 
		this.gbRunReport.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
			| System.Windows.Forms.AnchorStyles.Left) 
			| System.Windows.Forms.AnchorStyles.Right)));
		this.gbRunReport.Controls.Add(this.gbWarningNoReport);
		this.gbRunReport.Controls.Add(this.cbShowCaseList);
		this.gbRunReport.Controls.Add(this.pnReports);
		this.gbRunReport.Controls.Add(this.cbAverageTotals);
		this.gbRunReport.Controls.Add(this.cbOnlyComplete);
		this.gbRunReport.Controls.Add(this.cbOnlyEmitterToCollector);
		this.gbRunReport.Location = new System.Drawing.Point(4, 0);
		this.gbRunReport.Name = "gbRunReport";
		this.gbRunReport.Size = new System.Drawing.Size(636, 406);
		this.gbRunReport.TabIndex = 4;
		this.gbRunReport.TabStop = false;
		this.gbRunReport.Text = "report on the latest automated run";
		// 
		// gbWarningNoReport
		// 
		this.gbWarningNoReport.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
			| System.Windows.Forms.AnchorStyles.Right)));
		this.gbWarningNoReport.Controls.Add(this.lbWarningNoReport);
		this.gbWarningNoReport.Location = new System.Drawing.Point(16, 16);
		this.gbWarningNoReport.Name = "gbWarningNoReport";
		this.gbWarningNoReport.Size = new System.Drawing.Size(312, 96);
		this.gbWarningNoReport.TabIndex = 13;
		this.gbWarningNoReport.TabStop = false;
		this.gbWarningNoReport.Text = "notice";
		// 
		// lbWarningNoReport
		// 
		this.lbWarningNoReport.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
			| System.Windows.Forms.AnchorStyles.Left) 
			| System.Windows.Forms.AnchorStyles.Right)));
		this.lbWarningNoReport.BackColor = System.Drawing.SystemColors.ControlLightLight;
		this.lbWarningNoReport.Location = new System.Drawing.Point(16, 16);
		this.lbWarningNoReport.Name = "lbWarningNoReport";
		this.lbWarningNoReport.Size = new System.Drawing.Size(280, 64);
		this.lbWarningNoReport.TabIndex = 1;
		this.lbWarningNoReport.Click += new System.EventHandler(this.lbWarningNoReport_Click);
		this.lbWarningNoReport.TextChanged += new System.EventHandler(this.lbWarningNoReport_TextChanged);
		// 
		// pnReports
		// 
		this.pnReports.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
			| System.Windows.Forms.AnchorStyles.Left) 
			| System.Windows.Forms.AnchorStyles.Right)));
		this.pnReports.Controls.Add(this.splReports);
		this.pnReports.Controls.Add(this.pnBottomHalf);
		this.pnReports.Controls.Add(this.gbReportAggregated);
		this.pnReports.Location = new System.Drawing.Point(16, 64);
		this.pnReports.Name = "pnReports";
		this.pnReports.Size = new System.Drawing.Size(604, 328);
		this.pnReports.TabIndex = 12;
		this.pnReports.SizeChanged += new System.EventHandler(this.pnReports_SizeChanged);
		// 
		// splReports
		// 
		this.splReports.Dock = System.Windows.Forms.DockStyle.Top;
		this.splReports.Location = new System.Drawing.Point(0, 104);
		this.splReports.Name = "splReports";
		this.splReports.Size = new System.Drawing.Size(604, 3);
		this.splReports.TabIndex = 11;
		this.splReports.TabStop = false;
		// 
		// pnBottomHalf
		// 
		this.pnBottomHalf.Controls.Add(this.splReports2);
		this.pnBottomHalf.Controls.Add(this.gbReportByCase);
		this.pnBottomHalf.Controls.Add(this.gbReportResources);
		this.pnBottomHalf.Dock = System.Windows.Forms.DockStyle.Fill;
		this.pnBottomHalf.Location = new System.Drawing.Point(0, 104);
		this.pnBottomHalf.Name = "pnBottomHalf";
		this.pnBottomHalf.Size = new System.Drawing.Size(604, 224);
		this.pnBottomHalf.TabIndex = 14;
		// 
		// splReports2
		// 
		this.splReports2.Dock = System.Windows.Forms.DockStyle.Top;
		this.splReports2.Location = new System.Drawing.Point(0, 82);
		this.splReports2.Name = "splReports2";
		this.splReports2.Size = new System.Drawing.Size(604, 4);
		this.splReports2.TabIndex = 14;
		this.splReports2.TabStop = false;
		// 
		// gbReportByCase
		// 
		this.gbReportByCase.Controls.Add(this.dgReportByCase);
		this.gbReportByCase.Dock = System.Windows.Forms.DockStyle.Fill;
		this.gbReportByCase.Location = new System.Drawing.Point(0, 82);
		this.gbReportByCase.Name = "gbReportByCase";
		this.gbReportByCase.Size = new System.Drawing.Size(604, 142);
		this.gbReportByCase.TabIndex = 13;
		this.gbReportByCase.TabStop = false;
		this.gbReportByCase.Text = "case list";
		this.gbReportByCase.VisibleChanged += new System.EventHandler(this.gbReportByCase_VisibleChanged);
		// 
		// gbReportResources
		// 
		this.gbReportResources.Controls.Add(this.dgReportOnResources);
		this.gbReportResources.Dock = System.Windows.Forms.DockStyle.Top;
		this.gbReportResources.Location = new System.Drawing.Point(0, 0);
		this.gbReportResources.Name = "gbReportResources";
		this.gbReportResources.Size = new System.Drawing.Size(604, 82);
		this.gbReportResources.TabIndex = 15;
		this.gbReportResources.TabStop = false;
		this.gbReportResources.Text = "resource utilization";
		this.gbReportResources.VisibleChanged += new System.EventHandler(this.gbReportResources_VisibleChanged);
		// 
		// dgReportOnResources
		// 
		this.dgReportOnResources.BackgroundColor = System.Drawing.SystemColors.Control;
		this.dgReportOnResources.BorderStyle = System.Windows.Forms.BorderStyle.None;
		this.dgReportOnResources.CaptionBackColor = System.Drawing.SystemColors.Control;
		this.dgReportOnResources.CaptionFont = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
		this.dgReportOnResources.CaptionForeColor = System.Drawing.SystemColors.ControlText;
		this.dgReportOnResources.CaptionText = "aggregated:";
		this.dgReportOnResources.CaptionVisible = false;
		this.dgReportOnResources.CausesValidation = false;
		this.dgReportOnResources.DataMember = "";
		this.dgReportOnResources.Dock = System.Windows.Forms.DockStyle.Fill;
		this.dgReportOnResources.HeaderForeColor = System.Drawing.SystemColors.ControlText;
		this.dgReportOnResources.Location = new System.Drawing.Point(3, 16);
		this.dgReportOnResources.Name = "dgReportOnResources";
		this.dgReportOnResources.ParentRowsVisible = false;
		this.dgReportOnResources.ReadOnly = true;
		this.dgReportOnResources.RowHeadersVisible = false;
		this.dgReportOnResources.Size = new System.Drawing.Size(598, 63);
		this.dgReportOnResources.TabIndex = 9;
		// 
		// gbReportAggregated
		// 
		this.gbReportAggregated.Controls.Add(this.dgReportAggregated);
		this.gbReportAggregated.Dock = System.Windows.Forms.DockStyle.Top;
		this.gbReportAggregated.Location = new System.Drawing.Point(0, 0);
		this.gbReportAggregated.Name = "gbReportAggregated";
		this.gbReportAggregated.Size = new System.Drawing.Size(604, 104);
		this.gbReportAggregated.TabIndex = 10;
		this.gbReportAggregated.TabStop = false;
		this.gbReportAggregated.Text = "report per emitter-collector pair";
		// 
		// cbAverageTotals
		// 
		this.cbAverageTotals.Location = new System.Drawing.Point(24, 40);
		this.cbAverageTotals.Name = "cbAverageTotals";
		this.cbAverageTotals.Size = new System.Drawing.Size(96, 16);
		this.cbAverageTotals.TabIndex = 5;
		this.cbAverageTotals.Text = "average totals";
		this.cbAverageTotals.CheckedChanged += new System.EventHandler(this.cbAverageTotals_CheckedChanged);
		// 
		// ucCurrentSimulationCounts
		// 
		this.ucCurrentSimulationCounts.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
		this.ucCurrentSimulationCounts.Location = new System.Drawing.Point(344, 16);
		this.ucCurrentSimulationCounts.Name = "ucCurrentSimulationCounts";
		this.ucCurrentSimulationCounts.Size = new System.Drawing.Size(280, 40);
		this.ucCurrentSimulationCounts.TabIndex = 14;
		// 
		// RunReporter
		// 
		this.Controls.Add(this.ucCurrentSimulationCounts);
		this.Controls.Add(this.gbRunReport);
		this.Name = "RunReporter";
		this.Size = new System.Drawing.Size(640, 408);
		((System.ComponentModel.ISupportInitialize)(this.dgReportByCase)).EndInit();
		((System.ComponentModel.ISupportInitialize)(this.dgReportAggregated)).EndInit();
		this.gbRunReport.ResumeLayout(false);
		this.gbWarningNoReport.ResumeLayout(false);
		this.pnReports.ResumeLayout(false);
		this.pnBottomHalf.ResumeLayout(false);
		this.gbReportByCase.ResumeLayout(false);
		this.gbReportResources.ResumeLayout(false);
		((System.ComponentModel.ISupportInitialize)(this.dgReportOnResources)).EndInit();
		this.gbReportAggregated.ResumeLayout(false);
		this.ResumeLayout(false);

	}

#endregion



#region Properties

	private PNMLTokenGame.PNMLGameReporter gameReporter
	{
		get
		{
			return _gameReporter;
		}
	}
	/// <summary>
	/// Update the "number of cases" controls in the control.
	/// </summary>
	private void updateCaseCounters()
	{
		// Callback for both case reporters; it needs both to be assigned, which StartMonitoring
		// does before calling it itself.
		ucCurrentSimulationCounts.CurrentNrCasesGenerated.Value=_generatedCasesReporter.Count;
		ucCurrentSimulationCounts.CurrentNrCasesCompleted.Value=_completedCasesReporter.Count;
	}

#endregion


#region Operations

	public void StartMonitoring(PNMLGame game)
	{
		if(game!=null)
		{
			// Removing the handler from this game before adding it keeps a repeated call with the
			// same game from subscribing reflectTime twice.
			game.TimeAdvanced-=new PNMLTokenGame.PNMLGame.TimeAdvancedEventHandler(reflectTime);
		}
		// Detaches the reporter first, so a null game leaves nothing monitored.
		_gameReporter.Monitor(null);

		if(game==null)return;

		_gameReporter.Monitor(game);
		game.TimeAdvanced+=new PNMLTokenGame.PNMLGame.TimeAdvancedEventHandler(reflectTime);
		// Resets the shown time to zero for the new game.
		reflectTime(0);
		_completedCasesReporter=new PNMLTokenGame.PNMLNrCompletedCasesReporter(game,
			new ObserverDelegate(this.updateCaseCounters));
		_generatedCasesReporter=new PNMLTokenGame.PNMLNrGeneratedCasesReporter(game,
			new ObserverDelegate(this.updateCaseCounters));
		updateCaseCounters();
		// Clears any tables from the previous game and sets the notice for the new one.
		emptyReports();
	}

	private void reflectTime(double now)
	{
		this.ucCurrentSimulationCounts.CurrentTime.Value=now;
	}

	private void myInitialize()
	{
		// A MissingMethodException from any of these steps is swallowed, so construction still
		// completes.
		try
		{
		refreshViewConfigurationControls();
		adjustVisibilityToWarning();
		emptyReports();
		reproportionReport();
		}
		catch(MissingMethodException){};
	}

	private void refreshViewConfigurationControls()
	{
		// Outside experimental mode the filters cannot be changed, so they are reset to their
		// defaults and their checkboxes hidden.
		if(Features.ExperimentalMode)
		{
			cbAverageTotals.Visible=true;
			cbOnlyEmitterToCollector.Visible=true;
			cbOnlyComplete.Visible=true;
		}
		else
		{
			this._onlyEmitterToCollector=true;
			this._onlyComplete=true;
			this._averageTotals=true;
			cbAverageTotals.Visible=false;
			cbOnlyEmitterToCollector.Visible=false;
			cbOnlyComplete.Visible=false;
		}
		this.gbReportByCase.Visible=this._showCaseList;
		// Setting Checked raises the CheckedChanged handlers, but each returns at once because its
		// field already equals the new value, so no Report runs from here.
		this.cbShowCaseList.Checked=this._showCaseList;
		this.cbOnlyEmitterToCollector.Checked=this._onlyEmitterToCollector;
		this.cbOnlyComplete.Checked=this._onlyComplete;
		this.cbAverageTotals.Checked=this._averageTotals;
	}

	public void Report()
	{
		if(!generateGameReports())return;
		fillDataGrids();
	}

	public bool CanReport
	{
		get{
			if(gameReporter==null||gameReporter.GameStateBeingMonitored==null)return false;
			// With the emitter-collector filter on, a model whose game state says it cannot
			// complete cases has nothing to report.
			if(_onlyEmitterToCollector)
				if(!gameReporter.GameStateBeingMonitored.MayBeAbleToCompleteCases)return false;
			return true;
			}
	}

	private bool emptyReports()
	{
		this._latestReportByCase=null;
		this._latestReportAggregated=null;
		this._latestReportOnResources=null;
		this.dgReportAggregated.DataSource=null;
		this.dgReportByCase.DataSource=null;
		this.dgReportOnResources.DataSource=null;
		// The resource group is shown only when the monitored model employs roles.
		if(gameReporter==null||gameReporter.GameStateBeingMonitored==null)
			this.gbReportResources.Visible=false;
		else this.gbReportResources.Visible=gameReporter.GameStateBeingMonitored.EmploysRoles;
		// Returns false with a notice when no report is possible; otherwise the notice prompts for
		// a run.
		if(!CanReport)
		{
			lbWarningNoReport.Text="No simulation report can be shown for the present model.";
			adjustVisibilityToWarning();
			return false;
		}
		lbWarningNoReport.Text="Run a simulation to obtain a report.";
		return true;
	}

	/// <summary>
	/// Fills the DataTables with the appropriate report.
	/// </summary>
	private bool generateGameReports()
	{
		if(!emptyReports())return false;

		try
		{
			PNMLGameReport report=this.gameReporter;
			// The case list is built from the unfiltered report; only the aggregated and resource
			// tables follow the checkbox filters.
			this._latestReportByCase=report.ToTable(Features.ExperimentalMode);
			this._latestReportByCase.DefaultView.Sort="case";

			PNMLGameReport reportPerCase=report;
			// Filters apply in order: complete cases, then emitter-to-collector, then grouping by
			// source and sink, then optional averaging of totals.
			if(_onlyComplete)reportPerCase=reportPerCase.OnlyComplete();
			if(_onlyEmitterToCollector)reportPerCase=reportPerCase.OnlyFromEmitterToCollector();
			PNMLGameReport reportAggregated=reportPerCase.AggregatedBySourceAndSink();
			if(_averageTotals)reportAggregated=reportAggregated.WithTotalsAveraged();
			this._latestReportAggregated=reportAggregated.ToTable(Features.ExperimentalMode);
			this._latestReportOnResources=reportAggregated.RolesToTable();
		
			// Sort strings name columns of the generated tables; a missing column makes the
			// assignment throw, which the catch turns into false.
			this._latestReportAggregated.DefaultView.Sort="from, to";
			this._latestReportOnResources.DefaultView.Sort="% busy DESC";
			return true;
		}
		catch(Exception)
		{
			// Any failure makes Report skip binding the grids.
			return false;
		}
	}

	private static bool displayTablifiedGameReport(DataTable dt, DataGrid dg)
	{
		if(dt==null)
		{
		    dg.DataSource=null;
			dg.Enabled=false;
			return false;
		}
		dg.Enabled=true;
		dg.SuspendLayout();
		dg.DataSource=dt;
		dg.ResumeLayout();
		// If the grid does not keep the table as its DataSource, it is disabled and false is
		// returned, as for a null table.
		if(dg.DataSource==null)
		{
			dg.Enabled=false;
			return false;
		}
		return true;
	}

	private void fillDataGrids()
	{
		try
		{
		if(gameReporter==null||gameReporter.GameStateBeingMonitored==null)
			this.gbReportResources.Visible=false;
		else this.gbReportResources.Visible=gameReporter.GameStateBeingMonitored.EmploysRoles;
		this.lbWarningNoReport.SuspendLayout();
		// The messages below overwrite one another, so the aggregated-report message, set last,
		// wins over the case-list one.
		lbWarningNoReport.Text="";
		if(!displayTablifiedGameReport(this._latestReportByCase,this.dgReportByCase))
			lbWarningNoReport.Text="The case list could not be generated.";
		else
		{
			if(this._latestReportByCase.Rows.Count==0)
				lbWarningNoReport.Text="The case list is empty.";
		}
		displayTablifiedGameReport(this._latestReportOnResources,this.dgReportOnResources);
		bool aggregatedShown=
			displayTablifiedGameReport(this._latestReportAggregated,this.dgReportAggregated);
		if(!aggregatedShown||_latestReportAggregated==null)
			lbWarningNoReport.Text="No simulation report is available to show.";
		else
		{
			if(this._latestReportAggregated.Rows.Count==0)
			{
				// No generated cases means nothing has run yet, so no notice is shown. Example:
				// with 5 cases generated, zero aggregated rows and only-complete on, the "no
				// complete case" message appears.
				if(this.ucCurrentSimulationCounts.CurrentNrCasesGenerated.Value==0)
				{
					lbWarningNoReport.Text="";
				}
				else
				{
					if(_onlyComplete)
					{
						lbWarningNoReport.Text="The emitter->collector report is empty." + 
							"  No complete case went from emitter to collector.";
					}
					else
					{
						lbWarningNoReport.Text="The emitter->collector report is empty." + 
							"  No case was completed.";
					}
				}
			}
		}
		}
		catch(Exception)
		{}
		// This sits outside the try, so layout is resumed even after a swallowed exception.
		lbWarningNoReport.ResumeLayout();
	}

	private void adjustVisibilityToWarning()
	{
		// The notice is hidden exactly when its text is empty.
		gbWarningNoReport.Visible=(lbWarningNoReport.Text!="");
	}

	private void reproportionReport()
	{
		// Heights use integer division of the panel height. With 328 pixels and both the case list
		// and resources visible, the aggregated and resource groups get 109 each and the case
		// list, docked Fill, takes the rest.
		if(this.gbReportByCase.Visible)
		{
			if(this.gbReportResources.Visible)
			{
				this.gbReportAggregated.Height=this.pnReports.Height/3;
				this.gbReportResources.Height=this.pnReports.Height/3;
			}
			else
			{
				// With resources hidden, the aggregated group gets 164 and the case list fills the
				// remainder.
				this.gbReportAggregated.Height=this.pnReports.Height/2;
			}
		}
		else
		{
			if(this.gbReportResources.Visible)
			{
				// With the case list hidden, resources is docked Fill by
				// gbReportByCase_VisibleChanged, so it takes whatever the aggregated group leaves.
				this.gbReportAggregated.Height=this.pnReports.Height/2;
			}
			else
			{
				// With neither lower group shown, the aggregated group takes the whole height, for
				// example 328.
				this.gbReportAggregated.Height=this.pnReports.Height;
			}
		}
	}

#endregion



#region Event reactors



	private void dgReportByCase_DataSourceChanged(object sender, EventArgs e)
	{
		// Each rebinding of the case grid, including the reset in emptyReports, reapplies the
		// mode-dependent checkbox state.
		this.refreshViewConfigurationControls();
	}

	private void cbShowCaseList_CheckedChanged(object sender, EventArgs e)
	{
		// The guard makes a programmatic set to the current value a no-op; toggling the case list
		// only changes visibility and does not rebuild reports.
		if(this._showCaseList==cbShowCaseList.Checked)return;
		this._showCaseList=cbShowCaseList.Checked;
		this.gbReportByCase.Visible=this._showCaseList;
	}

	private void cbOnlyEmitterToCollector_CheckedChanged(object sender, EventArgs e)
	{
		// Changing a filter rebuilds and rebinds all reports at once.
		if(this._onlyEmitterToCollector==cbOnlyEmitterToCollector.Checked)return;
		this._onlyEmitterToCollector=cbOnlyEmitterToCollector.Checked;
		Report();
	}

	private void cbOnlyComplete_CheckedChanged(object sender, EventArgs e)
	{
		if(this._onlyComplete==cbOnlyComplete.Checked)return;
		this._onlyComplete=cbOnlyComplete.Checked;
		Report();
	}


	private void cbAverageTotals_CheckedChanged(object sender, EventArgs e)
	{
		if(this._averageTotals==cbAverageTotals.Checked)return;
		this._averageTotals=cbAverageTotals.Checked;
		Report();
	}


	private void gbReportByCase_VisibleChanged(object sender, EventArgs e)
	{
		if(this.gbReportByCase.Visible)
		{
			// With the case list hidden, the resource group fills the space below the splitter
			// instead of keeping a fixed height.
			this.gbReportResources.Dock=DockStyle.Top;
		}
		else
		{
			this.gbReportResources.Dock=DockStyle.Fill;
		}
		reproportionReport();
	}

	private void gbReportResources_VisibleChanged(object sender, EventArgs e)
	{
		reproportionReport();
	}

	private void pnReports_SizeChanged(object sender, EventArgs e)
	{
		reproportionReport();
	}

	private void lbWarningNoReport_TextChanged(object sender, EventArgs e)
	{
		adjustVisibilityToWarning();
	}

	private void lbWarningNoReport_Click(object sender, EventArgs e)
	{
		// Hides the notice until its text next changes, since TextChanged recomputes its
		// visibility.
		gbWarningNoReport.Visible=false;
	}

#endregion

}
}
