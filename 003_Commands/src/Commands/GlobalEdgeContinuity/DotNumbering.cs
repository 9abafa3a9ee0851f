using System.Collections.Generic;
using System.Linq;
using Rhino.Geometry;

namespace Commands.Commands.GlobalEdgeContinuity;

// Assigned dot labels: keeping a dot's number across analysis runs.
//
// The analysis recomputes every result from scratch. Without this, every
// rerun would hand out fresh numbers, and a dot someone was about to look
// at would change its label.
//
// Numbers are reused per comparison (per `ResultKey`). A new result first
// takes a number freed by a removed result of the same comparison, the one
// nearest to it. A removed result whose number was not taken over is
// retired. Its number is kept for that comparison and is reused when the
// comparison comes back. Only then is a number above every one in use or
// retired handed out. `Clear` discards the retired numbers: the numbering
// is a working state for an analysis, not part of the document.
internal sealed class DotNumbering
{
    private readonly Dictionary<ResultKey, SortedSet<int>> _retired = new Dictionary<ResultKey, SortedSet<int>>();

    internal record struct Numbered(ResultKey Key, Point3d Position, int Number);

    internal void Clear()
    {
        _retired.Clear();
    }

    internal List<int> Assign(IList<(ResultKey Key, Point3d Position)> added, IList<Numbered> removed, ICollection<int> inUse)
    {
        // -1 marks "not yet numbered"; every handed-out number is zero or above.
        var numbers = Enumerable.Repeat(-1, added.Count).ToList();
        var taken = new HashSet<int>(inUse);

        foreach (var sameKey in Enumerable.Range(0, added.Count).GroupBy(i => added[i].Key))
        {
            // Only the lowest-numbered removed results of this comparison are offered, one per
            // added result, so surplus removed numbers go to retirement rather than being picked
            // by distance.
            var candidates = removed
                .Where(r => r.Key == sameKey.Key)
                .OrderBy(r => r.Number)
                .Take(sameKey.Count())
                .ToList();

            foreach (var i in sameKey)
            {
                if (candidates.Count == 0)
                {
                    break;
                }

                var nearest = 0;
                // Greedy, in added order: each added result takes the nearest remaining candidate,
                // so an earlier one can claim a number a later one sits closer to.
                for (var k = 1; k < candidates.Count; k++)
                {
                    if (added[i].Position.DistanceTo(candidates[k].Position) < added[i].Position.DistanceTo(candidates[nearest].Position))
                    {
                        nearest = k;
                    }
                }

                numbers[i] = candidates[nearest].Number;
                taken.Add(numbers[i]);
                candidates.RemoveAt(nearest);
            }
        }

        foreach (var r in removed)
        {
            // At this point only reused numbers are in the list, so any removed number not taken
            // over here is kept for its comparison.
            if (!numbers.Contains(r.Number))
            {
                Retired(r.Key).Add(r.Number);
            }
        }

        for (var i = 0; i < added.Count; i++)
        {
            if (numbers[i] < 0 && _retired.TryGetValue(added[i].Key, out var pool))
            {
                // The pool is sorted, so this takes the lowest retired number not already in use.
                var reused = pool.Where(n => !taken.Contains(n)).DefaultIfEmpty(-1).First();
                if (reused >= 0)
                {
                    pool.Remove(reused);
                    numbers[i] = reused;
                    taken.Add(reused);
                }
            }
        }

        // Above every used and retired number, so a retired one is never handed to another
        // comparison. Example: in use {0, 3}, retired {5} gives 6; nothing at all gives 0.
        var next = taken.Concat(_retired.Values.SelectMany(s => s)).DefaultIfEmpty(-1).Max() + 1;
        for (var i = 0; i < added.Count; i++)
        {
            if (numbers[i] < 0)
            {
                numbers[i] = next++;
            }
        }

        return numbers;
    }

    private SortedSet<int> Retired(ResultKey key)
    {
        if (!_retired.TryGetValue(key, out var set))
        {
            _retired[key] = set = new SortedSet<int>();
        }

        return set;
    }
}
