using System.Diagnostics;

namespace Rhino.Runtime.Code.Execution;

/// <summary>
/// Represents a tool for measuring time. Used internally to record timing
/// of a <see cref="Code"/> run.
/// </summary>
public class PerfMonitor
{
	private readonly Stopwatch _profiler = new();
	private readonly Dictionary<uint, TimeSpan> _spans = new();
	private readonly Dictionary<uint, TimeSpan> _sums = new();

	/// <summary>
	/// Count of open steps; the stopwatch runs only while it is above zero and is reset when it
	/// drops back to zero.
	/// </summary>
	private int _steps;

	public virtual void BeginStep(uint step)
	{
		// Read before Start, so the first open step records an offset of zero.
		_spans[step] = _profiler.Elapsed;
		if (_steps == 0) _profiler.Start();
		_steps++;
	}

	public virtual void EndStep(uint step)
	{
		// An unmatched EndStep records nothing but still lowers the open-step count.
		if (_spans.ContainsKey(step))
		{
			var span = _profiler.Elapsed - _spans[step];
			// Durations of a repeated step add up until Reset.
			if (_sums.ContainsKey(step))
				_sums[step] += span;
			else
				_sums[step] = span;
		}

		_steps--;

		if (_steps == 0)
		{
			_profiler.Stop();
			_profiler.Reset();
		}
	}

	public void Reset()
	{
		_spans.Clear();
		_sums.Clear();
	}

	/// <summary>
	/// Retrieves the elapsed time for specific steps of a process.
	/// </summary>
	/// <param name="step">The step index corresponding to a section
	/// of code that was profiled.</param>
	/// <returns>The elapsed time for that step.</returns>
	public TimeSpan GetTimeSpan(uint step)
	{
		return _sums[step];
	}

	public bool TryGetTimeSpan(uint step, out TimeSpan span)
	{
		return _sums.TryGetValue(step, out span);
	}

	/// <summary>
	/// Computes the mean and standard deviation from a collection of times.
	/// </summary>
	/// <param name="timeSpans">The collection of times.</param>
	/// <param name="meanTime">The computed mean time.</param>
	/// <param name="stdDev">The computed standard deviation.</param>
	public static void ComputeDeviation(
		IEnumerable<TimeSpan> timeSpans,
		out TimeSpan meanTime,
		out TimeSpan stdDev)
	{
		if (timeSpans == null || !timeSpans.Any())
			throw new ArgumentException(
				"The collection of times cannot be null or empty.");

		// Convert the timerecords to milliseconds
		var times = timeSpans.Select(time => time.TotalMilliseconds).ToList();

		// Computing the Average
		var mean = times.Average();

		// Perform the Sum of (value-avg)_2_2. Then Average it.
		var variance = times.Average(ms => Math.Pow(ms - mean, 2));

		// Put it back to TimeSpan
		var stdDevMs = Math.Sqrt(variance);

		// Population deviation, dividing by n: 10 ms and 20 ms give a mean of 15 ms and a
		// deviation of 5 ms.
		stdDev = TimeSpan.FromMilliseconds(stdDevMs);
		meanTime = TimeSpan.FromMilliseconds(mean);
	}
}
