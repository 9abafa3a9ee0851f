/*
 * Traces contour lines of a 2D scalar field made by point particles, using a marching-squares walk
 * over an integer grid of square cells whose side length is Accuracy. GH_Context evaluates the
 * field through a replaceable FieldSolver delegate and loads each GH_CellInfo with four corner
 * potentials and a 4-bit inside/outside mask. It then follows the contour from cell to cell.
 * MC_FirstStep seeds two vertices and a heading, and after that MC_NextStep turns each mask and
 * entry direction into one edge vertex and the next heading. Each finished loop is a
 * GH_IsoSurface, a vertex list that can report whether it closes on itself and can smooth its
 * points in place. A sparse boolean grid, shared for the whole of one SolveIsoSurfaces call,
 * records visited cells so that a later particle's search stops when it reaches one of them.
 */
using System;
using System.Collections.Generic;
namespace GH_Util.MetaBall
{
    /// <summary>
    /// A contour is a plain vertex list, and TraceIsoSurface appends vertices in walk order, so
    /// entries next to each other in the list are points next to each other on the line.
    /// </summary>
    public class GH_IsoSurface : List<GH_Vertex>
    {
        public GH_IsoSurface()
            : base() { }
        public GH_IsoSurface(Int32 initial_capacity) :
            base(initial_capacity) { }

        public Boolean IsClosed
        {
            // Check if the current iso-surface is closed.
            get
            {
                Int32 countMinusOne = this.Count - 1;
                // A list with fewer than three vertices never counts as closed. With exactly
                // three, index 0 is compared with index 2 using the == operator.
                if (countMinusOne < 2) return false;

                return (this[0] == this[countMinusOne]);
            }
        }

        /// <summary>
        /// Applies a 1-2-1 weighted average to X and Y in place. Neighbours are read from
        /// positions, whose entries are new GH_Vertex objects built before any vertex is written,
        /// so each new point is computed from old coordinates rather than from points already
        /// smoothed on this pass.
        /// </summary>
        public void Smooth()
        {
            // Create a list to store current positions in.
            List<GH_Vertex> positions = new List<GH_Vertex>(this.Count);
            for (Int32 i = 0; i < this.Count; i++)
                positions.Add(new GH_Vertex(this[i]));

            // Iterate through vertices, wrapping around for the first position
            // (as it might be part of a closed polyline)
            for (Int32 i = 0; i < Count - 2; i++)
            {
                // The loop stops at Count - 3, so the two last vertices are not averaged here. The
                // final one is overwritten from the first vertex below, and the one at Count - 2
                // keeps its position. At i = 0 the previous neighbour is Count - 2 and not Count -
                // 1, because in a closed list the last vertex repeats the first.
                Int32 previous_index = i - 1;
                Int32 next_index = i + 1;

                if (i == 0)
                    previous_index = this.Count - 2;

                // Example: previous X 0, current X 4 and next X 10 give 2 * 4 + 0 + 10 = 18, and
                // 0.25 * 18 = 4.5.
                Double Sx = (2d * positions[i].X) + positions[previous_index].X + positions[next_index].X;
                Double Sy = (2d * positions[i].Y) + positions[previous_index].Y + positions[next_index].Y;

                this[i].X = 0.25 * Sx;
                this[i].Y = 0.25 * Sy;
            }

            // Replicate position change, where appropriate.
            this[this.Count - 1].X = this[0].X;
            // Together with the X copy above, this gives the last vertex the first vertex's
            // smoothed coordinates, so a closed list still ends where it starts. On an empty list
            // Count - 1 is -1 and the indexer throws ArgumentOutOfRangeException.
            this[this.Count - 1].Y = this[0].Y;
        }
    }

    /// <summary>
    /// One marching-squares cell at integer grid position (x, y). LocalConditions puts va at corner
    /// (x, y), vb at (x + 1, y), vc at (x + 1, y + 1) and vd at (x, y + 1). By the code, a and b
    /// therefore lie on edge_b and d and c lie on edge_t. A single instance is shifted and
    /// refreshed as the tracer walks.
    /// </summary>
    public class GH_CellInfo
    {
        public Int32 x, y;

        public Double va, vb, vc, vd;

        /// <summary>
        /// Physical bounds of the cell, set by DetermineRealBox. They match x and y only after that
        /// method has run for the current position.
        /// </summary>
        public Double edge_l, edge_r, edge_t, edge_b;

        /// <summary>
        /// Reads as all-outside until DetermineMask runs.
        /// </summary>
        public GH_Mask mask = GH_Mask._0000;

        public GH_CellInfo()
        {

        }

        public GH_CellInfo(Int32 nX, Int32 nY)
        {
            x = nX;
            y = nY;
        }

        public GH_CellInfo(Int32 nX, Int32 nY, Double na, Double nb, Double nc, Double nd)
        {
            x = nX;
            y = nY;
            va = na;
            vb = nb;
            vc = nc;
            vd = nd;
        }

        public void DetermineMask(Double threshold)
        {
            // Upper-edge is "AB", right is "BC", lower "CD", left is "DA".
            // Occupied vertex count by binary.
            Int32 count = 0;
            // Strictly greater counts as inside, so a corner equal to threshold is outside.
            // Example with threshold 0.6: va 0.9, vb 0.2, vc 0.7 and vd 0.5 give 8 + 2 = 10.
            if (va > threshold) count += 8;
            if (vb > threshold) count += 4;
            if (vc > threshold) count += 2;
            if (vd > threshold) count += 1;

            // Any sum from 0 to 15 can reach this cast. Corner a carries weight 8 and corner d
            // carries weight 1.
            mask = (GH_Mask)count;
        }

        public void DetermineRealBox(Double accuracy)
        {
            // Get actual physical boundary coordinates.
            edge_l = x * accuracy;
            edge_r = (x + 1) * accuracy;
            edge_b = y * accuracy;
            edge_t = (y + 1) * accuracy;
        }
    }

    /// <summary>
    /// Point source of the field. Both solvers read c as its strength and r as its radius scale.
    /// They take dz as the particle's own z, so z acts as a height above the plane where samples
    /// are taken.
    /// </summary>
    public class GH_Particle
    {
        public Double x, y, z;

        public Double c;
        /// <summary>
        /// Defaults to 1, which is also the value that InverseSquareSolver treats as needing no
        /// radius scaling.
        /// </summary>
        public Double r = 1.0d;

        public GH_Particle() { }

        public GH_Particle(Double nx, Double ny, Double nz, Double nc, Double nr)
        {
            x = nx;
            y = ny;
            z = nz;
            c = nc;
            r = nr;
        }
    }

    /// <summary>
    /// Owns the particles, the grid settings and the field delegate, and runs the contour search.
    /// The solver, the accuracy and the particle list are all read while solving, so changing any
    /// of them between calls changes later results.
    /// </summary>
    public class GH_Context
    {
        // An internal FieldSolver delegate is used to compute
        // the potential field of the problem.
        private FieldSolver m_solver;

        // List of all emitting particles.
        private List<GH_Particle> m_particle = new List<GH_Particle>();

        /// <summary>
        /// Side length of one cell in physical units. Grid corner (i, j) sits at (i * m_accuracy, j
        /// * m_accuracy).
        /// </summary>
        private Double m_accuracy = 1d;
        /// <summary>
        /// Cached reciprocal of m_accuracy, used to map a particle's coordinates to the cell that
        /// contains it. The Accuracy setter keeps it in step.
        /// </summary>
        private Double m_accuracy_inverse = 1d;
        private Double m_affinity = 1d;

        /// <summary>
        /// Instantiates a new Context which knows how to solve
        /// potential distribution (metaball shape). The field
        /// starts of empty and has no particles.
        /// </summary>
        public GH_Context()
        {
            // InverseSquareSolver stays the field until SolverDelegate is replaced.
            m_solver = InverseSquareSolver;
        }

        #region public properties
        /// <summary>
        /// Gets or sets the affinity of the field.
        /// </summary>
        public Double Affinity
        {
            get { return m_affinity; }
            set { m_affinity = value; }
        }

        /// <summary>
        /// Sets the accuracy of the meshing algorithm. Smaller values will make
        /// the solver slower, but the mesh will be of a higher quality. There is
        /// no upper-limit on the accuracy assignment. The Solver will make do.
        /// </summary>
        public Double Accuracy
        {
            get { return m_accuracy; }
            set
            {
                m_accuracy = value;
                // Both fields are always written together. An assignment of 0 gives positive
                // infinity here instead of throwing, because this is floating-point division.
                m_accuracy_inverse = 1d / value;
            }
        }

        /// <summary>
        /// Counts the amount of particles. New particles can be added using
        /// the AddParticle function.
        /// </summary>
        public Int32 ParticleCount
        {
            get { return m_particle.Count; }
        }

        public GH_Particle Particle(Int32 index)
        {
            // An index outside 0 to ParticleCount - 1 throws ArgumentOutOfRangeException, as List
            // indexing does.
            return m_particle[index];
        }
        #endregion

        #region dynamic particles
        /// <summary>
        /// Appends a new attraction particle to the end of the particle list.
        /// </summary>
        /// <param name="particle_x">X coordinate of the particle</param>
        /// <param name="particle_y">Y coordinate of the particle</param>
        public void AddParticle(Double particle_x, Double particle_y)
        { AddParticle(particle_x, particle_y, 1d, 1d); }

        /// <summary>
        /// Appends a new attraction particle to the end of the particle list.
        /// The specified particle charge must be a positive value.
        /// </summary>
        /// <param name="particle_x">X coordinate of the particle</param>
        /// <param name="particle_y">Y coordinate of the particle</param>
        /// <param name="particle_charge">positive particle strength value</param>
        public void AddParticle(Double particle_x, Double particle_y, Double particle_charge, Double particle_radius)
        { AddParticle(particle_x, particle_y, 0d, particle_charge, particle_radius); }

        /// <summary>
        /// Appends a new attraction particle to the end of the particle list.
        /// The specified particle charge must be a positive value.
        /// </summary>
        /// <param name="particle_x">X coordinate of the particle</param>
        /// <param name="particle_y">Y coordinate of the particle</param>
        /// <param name="particle_charge">positive particle strength value</param>
        public void AddParticle(Double particle_x, Double particle_y, Double particle_z, Double particle_charge, Double particle_radius)
        { m_particle.Add(new GH_Particle(particle_x, particle_y, particle_z, particle_charge, particle_radius)); }

        /// <summary>
        /// Removes a particle at given index (0 - based indexing) from the solution stack.
        /// </summary>
        /// <param name="index">Particle index, zero-based.</param>
        public void RemoveParticle(Int32 index)
        { m_particle.RemoveAt(index); }
        #endregion

        /// <summary>
        /// Finds the closest particle to a given point in the Context. A distance
        /// output parameter returns the closest particle distance.
        /// <para>If the context is empty, this method will return -1.</para>
        /// </summary>
        /// <param name="sample_x">Sample/Source X coordinate</param>
        /// <param name="sample_y">Sample/Source Y coordinate</param>
        /// <param name="distance">Output. Distance to closest particle.</param>
        /// <returns>-1 in case of error, or valid particle index.</returns>
        public Int32 ClosestParticle(Double sample_x, Double sample_y, out Double distance)
        { return ClosestParticle(sample_x, sample_y, 0d, out distance); }

        /// <summary>
        /// Finds the closest particle to a given point in the Context. A distance
        /// output parameter returns the closest particle distance.
        /// <para>If the context is empty, this method will return -1.</para>
        /// </summary>
        /// <param name="sample_x">Sample/Source X coordinate</param>
        /// <param name="sample_y">Sample/Source Y coordinate</param>
        /// <param name="distance">Output. Distance to closest particle.</param>
        /// <returns>-1 in case of error, or valid particle index.</returns>
        public Int32 ClosestParticle(Double sample_x, Double sample_y, Double sample_z, out Double distance)
        {
            // By squaring the distance we single out the global minimum.
            distance = Double.NaN;

            // With no particles, distance stays NaN alongside the -1.
            if (m_particle.Count == 0)
            {
                // Explicit error code for unset context.
                return -1;
            }
            else
            {
                // Starting at Double.MaxValue lets the first finite squared distance always
                // replace it.
                Double c = Double.MaxValue;
                Int32 r = -1;

                for (Int32 i = 0; i < m_particle.Count; i++)
                {
                    // Comparing squared distances picks the same winner as comparing true
                    // distances, because the square root is increasing, and it saves one root per
                    // particle.
                    Double i_dist = (m_particle[i].x - sample_x) * (m_particle[i].x - sample_x) + (m_particle[i].y - sample_y) * (m_particle[i].y - sample_y) + (m_particle[i].z - sample_z) * (m_particle[i].z - sample_z);
                    // Strict < keeps the lowest index on ties. Example: particles at (0,0,0) and
                    // (3,4,0) with sample (2,2,0) give squared distances 8 and 5, so index 1 wins.
                    if (i_dist < c)
                    {
                        c = i_dist;
                        r = i;
                    }
                }

                // Only the winner's value is rooted: sqrt(5) ≈ 2.236 in the example above.
                distance = Math.Sqrt(c);
                return r;
            }
        }

        public FieldSolver SolverDelegate
        {
            get { return m_solver; }
            // The new delegate serves every later Potential call. Assigning null makes Potential
            // throw NullReferenceException when it invokes the delegate.
            set { m_solver = value; }
        }

        /// <summary>
        /// Grid overload that turns corner indices into physical coordinates. LocalConditions
        /// passes Int32 values, so overload resolution picks this method; passing doubles would
        /// select the other overload and skip the scaling.
        /// </summary>
        private Double Potential(Int32 x, Int32 y)
        { return Potential(x * m_accuracy, y * m_accuracy); }

        /// <summary>
        /// Potential returns the summary of charges exerted on the given (sample) coordinates.
        /// </summary>
        /// <param name="x">Vertex X coordinate</param>
        /// <param name="y">Vertex Y coordinate</param>
        /// <returns>Potential Φ exerted at (x, y)</returns>
        public Double Potential(Double x, Double y)
        { return m_solver(this, x, y); }
        /// <summary>
        /// Each solver receives the context itself. Because the built-in solvers are static members
        /// of GH_Context, they can read its private particle list directly.
        /// </summary>
        public delegate Double FieldSolver(GH_Context context, Double x, Double y);

        /// <summary>
        /// Default FieldSolver for the metaball potential field, calculates the inverse-square distance
        /// sum from every particle to every coordinate pair.
        /// </summary>
        /// <param name="context">The metaball sample context</param>
        /// <param name="x">Sample x-coordinate</param>
        /// <param name="y">Sample y-coordinate</param>
        /// <returns>Inverse-square distance from sample coordinates to every particle</returns>
        public static Double InverseSquareSolver(GH_Context context, Double x, Double y)
        {
            Double s = 0d;
            for (Int32 i = 0; i < context.m_particle.Count; i++)
            {
                Double dx = x - context.m_particle[i].x;
                Double dy = y - context.m_particle[i].y;
                // The sample lies on the z = 0 plane, so dz is just the particle's height. A
                // raised particle therefore never gives its full strength at any sample point.
                Double dz = context.m_particle[i].z;
                Double di = (dx * dx) + (dy * dy) + (dz * dz);
                // When r is 1 the root and division are skipped, since dividing by 1 changes
                // nothing. Otherwise di becomes (distance / r) squared. Example: squared distance
                // 2 with r = 2 gives (1.414 / 2)^2 = 0.5.
                if (context.m_particle[i].r != 1.0d)
                {
                    di = Math.Sqrt(di);
                    di /= context.m_particle[i].r;
                    di *= di;
                }

                // The floor keeps the division finite at the particle itself. With accuracy 1 the
                // floor is 0.1, so one particle adds at most 10 times its charge. The floor scales
                // with cell size.
                di = Math.Max(di, 0.1d * context.m_accuracy);

                // Example: c = 2 with di = 2 adds 1, and c = 2 with di = 0.5 adds 4. Negative
                // charges subtract.
                s += context.m_particle[i].c * (1 / di);
            }
            return s;
        }

        /// <summary>
        /// Solves a smooth-potential distribution in between the particles
        /// Potential points are smooth, but individual particles may not be visible in the field.
        /// </summary>
        /// <param name="context">The metaball sample context</param>
        /// <param name="x">Sample x-coordinate</param>
        /// <param name="y">Sample y-coordinate</param>
        /// <returns>Sum of smooth particle potentials in the given coordinate set.</returns>
        public static Double SineFallOffSolver(GH_Context context, Double x, Double y)
        {
            Double s = 0d;
            for (Int32 i = 0; i < context.m_particle.Count; i++)
            {
                Double dx = x - context.m_particle[i].x;
                Double dy = y - context.m_particle[i].y;
                Double dz = context.m_particle[i].z;
                Double di = (dx * dx) + (dy * dy) + (dz * dz);
                di = Math.Sqrt(di);

                // Particles contribute nothing at or beyond their radius, so far from all of them
                // the sum is exactly 0. With r ≤ 0 every particle is skipped, because di is never
                // negative.
                if (di >= context.m_particle[i].r)
                    continue /* Outside of the circle */;

                di = Math.PI * (di / context.m_particle[i].r);
                // di is now an angle from 0 to π, and 0.5 cos + 0.5 falls from 1 at the centre to
                // 0 at the rim. Example: c = 1 at distance r / 2 gives angle π/2, cos 0, so the
                // contribution is 0.5.
                s += context.m_particle[i].c * ((0.5 * Math.Cos(di)) + 0.5);
            }

            return s;
        }

        /// <summary>
        /// Full evaluation used when a cell is first placed, at a cost of four solver calls. The
        /// mask must come after the corner loads because it reads them; the box depends only on x
        /// and y.
        /// </summary>
        private void LocalConditions(Double threshold, GH_CellInfo cell)
        {
            // Load cell vertex values
            cell.va = Potential(cell.x, cell.y);
            cell.vb = Potential(cell.x + 1, cell.y);
            cell.vc = Potential(cell.x + 1, cell.y + 1);
            cell.vd = Potential(cell.x, cell.y + 1);

            // Derive occupation mask
            cell.DetermineMask(threshold);
            // Derive x, y boundaries
            cell.DetermineRealBox(m_accuracy);
        }

        /// <summary>
        /// Moves the cell one step and reuses the two corner values it shares with the old cell, so
        /// each step costs two solver calls instead of four.
        /// </summary>
        private void LocalConditions(Double threshold, GH_CellInfo cell, GH_Direction cell_shift)
        {
            switch (cell_shift)
            {
                case GH_Direction.invalid:
                    // Because invalid throws here, TraceIsoSurface checks the heading for invalid
                    // before every shift.
                    throw new InvalidOperationException("Cannot shift cell in [invalid] direction.");

                case GH_Direction.left:
                    {
                        cell.x--;
                        // Moving left, the old a and d become the new b and c. These copies must
                        // happen before va and vd are overwritten with the new column, or the
                        // reused values are lost.
                        cell.vb = cell.va;
                        cell.vc = cell.vd;
                        cell.va = Potential(cell.x, cell.y);
                        cell.vd = Potential(cell.x, cell.y + 1);
                        break;
                    }
                case GH_Direction.right:
                    {
                        cell.x++;
                        // Moving right, the old vb at (x + 1, y) is exactly the new va at the
                        // incremented x, and vc becomes vd in the same way.
                        cell.va = cell.vb;
                        cell.vd = cell.vc;
                        cell.vb = Potential(cell.x + 1, cell.y);
                        cell.vc = Potential(cell.x + 1, cell.y + 1);
                        break;
                    }
                case GH_Direction.up:
                    {
                        cell.y++;
                        // Moving up, the old top row (d, c) becomes the new bottom row (a, b), and
                        // the new top row is computed at y + 1.
                        cell.va = cell.vd;
                        cell.vb = cell.vc;
                        cell.vc = Potential(cell.x + 1, cell.y + 1);
                        cell.vd = Potential(cell.x, cell.y + 1);
                        break;
                    }
                case GH_Direction.down:
                    {
                        cell.y--;
                        // Moving down, the old bottom row (a, b) becomes the new top row (d, c)
                        // before the new bottom row is computed.
                        cell.vc = cell.vb;
                        cell.vd = cell.va;
                        cell.va = Potential(cell.x, cell.y);
                        cell.vb = Potential(cell.x + 1, cell.y);
                        break;
                    }
            }

            // Derive occupation mask
            cell.DetermineMask(threshold);
            // Derive x, y boundaries
            cell.DetermineRealBox(m_accuracy);
        }


        public List<GH_IsoSurface> SolveIsoSurfaces(Double threshold)
        {
            GH_2DSparseArray<Boolean> unused;
            // Discards the visited-cell record, for callers that only want the contours.
            return SolveIsoSurfaces(threshold, out unused);
        }

        public List<GH_IsoSurface> SolveIsoSurfaces(Double threshold, out GH_2DSparseArray<Boolean> history)
        {
            // A fresh record for each call, shared by every particle's search and trace within
            // this call and keyed by grid index.
            history = new GH_2DSparseArray<Boolean>();
            // Capacity assumes one contour per particle. TrimExcess at the end releases whatever
            // was not used.
            List<GH_IsoSurface> rw = new List<GH_IsoSurface>(m_particle.Count);
            for (Int32 i = 0; i < m_particle.Count; i++)
            {
                // The cast truncates toward zero, so with accuracy 1 a particle at x = -0.5 starts
                // in cell 0, not -1. The particle's z plays no part in choosing the start cell.
                Int32 px = (Int32)(m_particle[i].x * m_accuracy_inverse);
                Int32 py = (Int32)(m_particle[i].y * m_accuracy_inverse);
                GH_CellInfo current_cell = new GH_CellInfo(px, py);
                LocalConditions(threshold, current_cell);

                while (true)
                {
                    history[current_cell.x, current_cell.y] = true;
                    // With all four corners inside, the contour is not in this cell yet. The
                    // search steps right one cell at a time, marking each cell, and gives up
                    // without a contour when it lands on a cell already recorded by this call.
                    if (current_cell.mask == GH_Mask._1111)
                    {
                        LocalConditions(threshold, current_cell, GH_Direction.right);
                        if (history.ContainsIndex(current_cell.x, current_cell.y))
                            break;
                    }
                    else
                    {
                        if (current_cell.mask == GH_Mask._0000)
                        {
                            // All corners outside means the field at the particle's own cell does
                            // not reach threshold, so this particle seeds no contour.
                            break;
                        }

                        // Mixed corners mean the contour crosses this cell. A null result means
                        // the walk failed somewhere, and nothing is added.
                        GH_IsoSurface surface = TraceIsoSurface(history, current_cell.x, current_cell.y, threshold);
                        if (surface != null)
                        {
                            rw.Add(surface);
                        }

                        // Whatever the outcome, each particle yields at most one contour.
                        break;
                    }
                }
            }

            rw.TrimExcess();
            return rw;
        }


        /// <summary>
        /// Walks the contour through neighbouring cells, marking each cell it enters in history. It
        /// stops when it is back in the start cell and the vertex list is closed. Any failed lookup
        /// returns null and drops the partial contour.
        /// </summary>
        private GH_IsoSurface TraceIsoSurface(GH_2DSparseArray<Boolean> history, Int32 initial_x, Int32 initial_y, Double threshold)
        {
            if (history == null) return null;

            GH_CellInfo cell = new GH_CellInfo(initial_x, initial_y);
            LocalConditions(threshold, cell);

            // Starting capacity only; the list grows past 1000 as needed.
            GH_IsoSurface rw = new GH_IsoSurface(1000);
            GH_Direction inner_dir = GH_Direction.invalid;

            // The first step adds two vertices on the start cell's edges and sets the heading. An
            // invalid heading here means the second lookup in MC_FirstStep missed.
            if (!MC_FirstStep(cell, threshold, rw, out inner_dir))
                return null;
            if (inner_dir == GH_Direction.invalid) return null;

            while (true)
            {
                if (inner_dir == GH_Direction.invalid) return null;
                // Shifting before the test means the start cell can only be matched after at least
                // one move.
                LocalConditions(threshold, cell, inner_dir);

                // Both conditions are needed. Passing through the start cell ends the walk only if
                // the first and last vertices also compare equal under ==.
                if (cell.x == initial_x && cell.y == initial_y && rw.IsClosed) break;
                // These marks are what let SolveIsoSurfaces stop later rightward searches that run
                // into this contour.
                history[cell.x, cell.y] = true;

                GH_Direction inner_dir_new = GH_Direction.invalid;
                GH_Vertex vertex;

                // Fails when the entered cell is uniformly inside or outside, or when its mask has
                // no exit for the current entry direction.
                if (!MC_NextStep(cell, threshold, inner_dir, out inner_dir_new, out vertex)) return null;
                if (inner_dir_new == GH_Direction.invalid) return null;
                if (vertex == null) return null;

                inner_dir = inner_dir_new;

                rw.Add(vertex);
                // Hard cap: after one million vertices the walk stops and returns the list as it
                // stands, possibly open.
                if (rw.Count > 1000000) break;
            }

            return rw;
        }
        /// <summary>
        /// Seeds a trace by running MC_NextStep twice on the start cell, with two chosen entry
        /// directions that each exit through one of the edges the contour crosses. The first call
        /// gives p0. The second gives p1 and the final heading, because dir is overwritten. The
        /// bool results are not checked, so a missed lookup reaches the caller only as an invalid
        /// dir. Example: for _0001, entering downward exits left, giving a left-edge p0, and
        /// entering rightward exits up, giving a top-edge p1 and heading up.
        /// </summary>
        private Boolean MC_FirstStep(GH_CellInfo cell, Double threshold, GH_IsoSurface surface, out GH_Direction dir)
        {
            GH_Vertex p0;
            GH_Vertex p1;
            switch (cell.mask)
            {
                case GH_Mask._0000:
                case GH_Mask._1111:
                    // A cell that is uniformly inside or outside has no crossing to start from.
                    // SolveIsoSurfaces only starts a trace on mixed cells, so it never triggers
                    // this throw.
                    throw new InvalidOperationException("Iso-surface tracing must begin on a sparse-array cell which intersects the desired iso-surface");


                case GH_Mask._0001:
                // Each mask shares a case with its complement, because flipping every corner
                // leaves the crossings on the same edges.
                case GH_Mask._1110:
                    MC_NextStep(cell, threshold, GH_Direction.down, out dir, out p0);
                    MC_NextStep(cell, threshold, GH_Direction.right, out dir, out p1);
                    surface.Add(p0);
                    surface.Add(p1);
                    return true;

                case GH_Mask._0010:
                case GH_Mask._1101:
                    MC_NextStep(cell, threshold, GH_Direction.down, out dir, out p0);
                    MC_NextStep(cell, threshold, GH_Direction.left, out dir, out p1);
                    surface.Add(p0);
                    surface.Add(p1);
                    return true;

                case GH_Mask._0100:
                case GH_Mask._1011:
                    MC_NextStep(cell, threshold, GH_Direction.left, out dir, out p0);
                    MC_NextStep(cell, threshold, GH_Direction.up, out dir, out p1);
                    surface.Add(p0);
                    surface.Add(p1);
                    return true;

                case GH_Mask._0111:
                case GH_Mask._1000:
                    MC_NextStep(cell, threshold, GH_Direction.up, out dir, out p0);
                    MC_NextStep(cell, threshold, GH_Direction.right, out dir, out p1);
                    surface.Add(p0);
                    surface.Add(p1);
                    return true;

                case GH_Mask._0011:
                case GH_Mask._1100:
                    MC_NextStep(cell, threshold, GH_Direction.left, out dir, out p0);
                    MC_NextStep(cell, threshold, GH_Direction.right, out dir, out p1);
                    surface.Add(p0);
                    surface.Add(p1);
                    return true;

                case GH_Mask._0110:
                case GH_Mask._1001:
                    MC_NextStep(cell, threshold, GH_Direction.up, out dir, out p0);
                    MC_NextStep(cell, threshold, GH_Direction.down, out dir, out p1);
                    surface.Add(p0);
                    surface.Add(p1);
                    return true;

                case GH_Mask._0101:
                    // For saddle masks, the two entry directions chosen here pick one of the two
                    // edge pairings that MC_NextStep defines for the mask.
                    MC_NextStep(cell, threshold, GH_Direction.up, out dir, out p0);
                    MC_NextStep(cell, threshold, GH_Direction.right, out dir, out p1);
                    surface.Add(p0);
                    surface.Add(p1);
                    return true;

                case GH_Mask._1010:
                    MC_NextStep(cell, threshold, GH_Direction.left, out dir, out p0);
                    MC_NextStep(cell, threshold, GH_Direction.up, out dir, out p1);
                    surface.Add(p0);
                    surface.Add(p1);
                    return true;

                default:
                    // Reached only by a mask value not named in the cases above.
                    throw new InvalidOperationException("Iso-surface tracing start could not find a valid case.");
            }
        }

        /// <summary>
        /// dir_in is the direction of travel that brought the walk into this cell. The vertex is
        /// placed on the edge the walk leaves by, and dir_out points at the cell across that edge.
        /// Left edge: X = edge_l, Y interpolated from va to vd. Bottom: va to vb. Right: vb to vc.
        /// Top: vd to vc.
        /// </summary>
        private Boolean MC_NextStep(GH_CellInfo cell, Double threshold, GH_Direction dir_in, out GH_Direction dir_out, out GH_Vertex vertex_out)
        {
            dir_out = GH_Direction.invalid;
            vertex_out = null;

            // A uniform cell has no crossing, so both checks return false with vertex_out null and
            // dir_out invalid.
            if (cell.mask == GH_Mask._0000)
                return false;

            if (cell.mask == GH_Mask._1111)
                return false;

            // From this point a lookup miss still returns false but leaves vertex_out as this
            // fresh vertex, so callers must test dir_out rather than the vertex.
            vertex_out = new GH_Vertex();

            switch (cell.mask)
            {
                // Only corner a differs from the rest, so the crossings are on the bottom (ab) and
                // left (ad) edges. Heading up enters through the bottom and leaves left; heading
                // right enters through the left and leaves down.
                case GH_Mask._0111:
                    {
                        if (dir_in == GH_Direction.up)
                        {
                            dir_out = GH_Direction.left;
                            vertex_out.X = cell.edge_l;
                            vertex_out.Y = __intrp(cell.va, cell.vd, threshold, cell.edge_b, cell.edge_t);
                            return true;
                        }

                        if (dir_in == GH_Direction.right)
                        {
                            dir_out = GH_Direction.down;
                            vertex_out.X = __intrp(cell.va, cell.vb, threshold, cell.edge_l, cell.edge_r);
                            vertex_out.Y = cell.edge_b;
                            return true;
                        }

                        break;
                    }
                // Complement of _0111, with the same two exits.
                case GH_Mask._1000:
                    {
                        if (dir_in == GH_Direction.up)
                        {
                            dir_out = GH_Direction.left;
                            vertex_out.X = cell.edge_l;
                            vertex_out.Y = __intrp(cell.va, cell.vd, threshold, cell.edge_b, cell.edge_t);
                            return true;
                        }

                        if (dir_in == GH_Direction.right)
                        {
                            dir_out = GH_Direction.down;
                            vertex_out.X = __intrp(cell.va, cell.vb, threshold, cell.edge_l, cell.edge_r);
                            vertex_out.Y = cell.edge_b;
                            return true;
                        }

                        break;
                    }
                // Only b differs, so the crossings are on the bottom (ab) and right (bc) edges.
                // Heading up leaves right, and heading left leaves down.
                case GH_Mask._0100:
                    {
                        if (dir_in == GH_Direction.up)
                        {
                            dir_out = GH_Direction.right;
                            vertex_out.X = cell.edge_r;
                            vertex_out.Y = __intrp(cell.vb, cell.vc, threshold, cell.edge_b, cell.edge_t);
                            return true;
                        }

                        if (dir_in == GH_Direction.left)
                        {
                            dir_out = GH_Direction.down;
                            vertex_out.X = __intrp(cell.va, cell.vb, threshold, cell.edge_l, cell.edge_r);
                            vertex_out.Y = cell.edge_b;
                            return true;
                        }

                        break;
                    }
                // Complement of _0100, with the same exits.
                case GH_Mask._1011:
                    {
                        if (dir_in == GH_Direction.up)
                        {
                            dir_out = GH_Direction.right;
                            vertex_out.X = cell.edge_r;
                            vertex_out.Y = __intrp(cell.vb, cell.vc, threshold, cell.edge_b, cell.edge_t);
                            return true;
                        }

                        if (dir_in == GH_Direction.left)
                        {
                            dir_out = GH_Direction.down;
                            vertex_out.X = __intrp(cell.va, cell.vb, threshold, cell.edge_l, cell.edge_r);
                            vertex_out.Y = cell.edge_b;
                            return true;
                        }

                        break;
                    }
                // Only c differs, so the crossings are on the right (bc) and top (dc) edges.
                // Heading down leaves right, and heading left leaves up.
                case GH_Mask._0010:
                    {
                        if (dir_in == GH_Direction.down)
                        {
                            dir_out = GH_Direction.right;
                            vertex_out.X = cell.edge_r;
                            vertex_out.Y = __intrp(cell.vb, cell.vc, threshold, cell.edge_b, cell.edge_t);
                            return true;
                        }

                        if (dir_in == GH_Direction.left)
                        {
                            dir_out = GH_Direction.up;
                            vertex_out.X = __intrp(cell.vd, cell.vc, threshold, cell.edge_l, cell.edge_r);
                            vertex_out.Y = cell.edge_t;
                            return true;
                        }

                        break;
                    }
                // Complement of _0010, with the same exits.
                case GH_Mask._1101:
                    {
                        if (dir_in == GH_Direction.down)
                        {
                            dir_out = GH_Direction.right;
                            vertex_out.X = cell.edge_r;
                            vertex_out.Y = __intrp(cell.vb, cell.vc, threshold, cell.edge_b, cell.edge_t);
                            return true;
                        }

                        if (dir_in == GH_Direction.left)
                        {
                            dir_out = GH_Direction.up;
                            vertex_out.X = __intrp(cell.vd, cell.vc, threshold, cell.edge_l, cell.edge_r);
                            vertex_out.Y = cell.edge_t;
                            return true;
                        }

                        break;
                    }
                // Only d differs, so the crossings are on the left (ad) and top (dc) edges.
                // Heading down leaves left, and heading right leaves up.
                case GH_Mask._0001:
                    {
                        if (dir_in == GH_Direction.down)
                        {
                            dir_out = GH_Direction.left;
                            vertex_out.X = cell.edge_l;
                            vertex_out.Y = __intrp(cell.va, cell.vd, threshold, cell.edge_b, cell.edge_t);
                            return true;
                        }

                        if (dir_in == GH_Direction.right)
                        {
                            dir_out = GH_Direction.up;
                            vertex_out.X = __intrp(cell.vd, cell.vc, threshold, cell.edge_l, cell.edge_r);
                            vertex_out.Y = cell.edge_t;
                            return true;
                        }

                        break;
                    }

                // Complement of _0001, with the same exits.
                case GH_Mask._1110:
                    {
                        if (dir_in == GH_Direction.down)
                        {
                            dir_out = GH_Direction.left;
                            vertex_out.X = cell.edge_l;
                            vertex_out.Y = __intrp(cell.va, cell.vd, threshold, cell.edge_b, cell.edge_t);
                            return true;
                        }

                        if (dir_in == GH_Direction.right)
                        {
                            dir_out = GH_Direction.up;
                            vertex_out.X = __intrp(cell.vd, cell.vc, threshold, cell.edge_l, cell.edge_r);
                            vertex_out.Y = cell.edge_t;
                            return true;
                        }

                        break;
                    }
                // The top row is inside and the bottom row outside, so the contour runs straight
                // across the left and right edges and the heading is kept.
                case GH_Mask._0011:
                    {
                        if (dir_in == GH_Direction.left)
                        {
                            dir_out = GH_Direction.left;
                            vertex_out.X = cell.edge_l;
                            vertex_out.Y = __intrp(cell.va, cell.vd, threshold, cell.edge_b, cell.edge_t);
                            return true;
                        }

                        if (dir_in == GH_Direction.right)
                        {
                            dir_out = GH_Direction.right;
                            vertex_out.X = cell.edge_r;
                            vertex_out.Y = __intrp(cell.vb, cell.vc, threshold, cell.edge_b, cell.edge_t);
                            return true;
                        }

                        break;
                    }

                // Complement of _0011, passing straight through horizontally.
                case GH_Mask._1100:
                    {
                        if (dir_in == GH_Direction.left)
                        {
                            dir_out = GH_Direction.left;
                            vertex_out.X = cell.edge_l;
                            vertex_out.Y = __intrp(cell.va, cell.vd, threshold, cell.edge_b, cell.edge_t);
                            return true;
                        }

                        if (dir_in == GH_Direction.right)
                        {
                            dir_out = GH_Direction.right;
                            vertex_out.X = cell.edge_r;
                            vertex_out.Y = __intrp(cell.vb, cell.vc, threshold, cell.edge_b, cell.edge_t);
                            return true;
                        }

                        break;
                    }

                // The right column is inside, so the contour runs straight across the bottom and
                // top edges and the heading is kept.
                case GH_Mask._0110:
                    {
                        if (dir_in == GH_Direction.up)
                        {
                            dir_out = GH_Direction.up;
                            vertex_out.X = __intrp(cell.vd, cell.vc, threshold, cell.edge_l, cell.edge_r);
                            vertex_out.Y = cell.edge_t;
                            return true;
                        }

                        if (dir_in == GH_Direction.down)
                        {
                            dir_out = GH_Direction.down;
                            vertex_out.X = __intrp(cell.va, cell.vb, threshold, cell.edge_l, cell.edge_r);
                            vertex_out.Y = cell.edge_b;
                            return true;
                        }

                        break;
                    }

                // Complement of _0110, passing straight through vertically.
                case GH_Mask._1001:
                    {
                        if (dir_in == GH_Direction.up)
                        {
                            dir_out = GH_Direction.up;
                            vertex_out.X = __intrp(cell.vd, cell.vc, threshold, cell.edge_l, cell.edge_r);
                            vertex_out.Y = cell.edge_t;
                            return true;
                        }

                        if (dir_in == GH_Direction.down)
                        {
                            dir_out = GH_Direction.down;
                            vertex_out.X = __intrp(cell.va, cell.vb, threshold, cell.edge_l, cell.edge_r);
                            vertex_out.Y = cell.edge_b;
                            return true;
                        }

                        break;
                    }

                // Saddle with b and d inside, where all four edges are crossed. Headings up and
                // right pair the bottom and left edges, cutting off corner a. Headings left and
                // down pair the right and top edges, cutting off corner c. Corners b and d stay
                // joined through the cell.
                case GH_Mask._0101:
                    {
                        if (dir_in == GH_Direction.up)
                        {
                            dir_out = GH_Direction.left;
                            vertex_out.X = cell.edge_l;
                            vertex_out.Y = __intrp(cell.va, cell.vd, threshold, cell.edge_b, cell.edge_t);
                            return true;
                        }

                        if (dir_in == GH_Direction.right)
                        {
                            dir_out = GH_Direction.down;
                            vertex_out.X = __intrp(cell.va, cell.vb, threshold, cell.edge_l, cell.edge_r);
                            vertex_out.Y = cell.edge_b;
                            return true;
                        }

                        if (dir_in == GH_Direction.left)
                        {
                            dir_out = GH_Direction.up;
                            vertex_out.X = __intrp(cell.vd, cell.vc, threshold, cell.edge_l, cell.edge_r);
                            vertex_out.Y = cell.edge_t;
                            return true;
                        }

                        if (dir_in == GH_Direction.down)
                        {
                            dir_out = GH_Direction.right;
                            vertex_out.X = cell.edge_r;
                            vertex_out.Y = __intrp(cell.vb, cell.vc, threshold, cell.edge_b, cell.edge_t);
                            return true;
                        }

                        break;
                    }
                // Saddle with a and c inside. Headings up and left pair the bottom and right
                // edges, cutting off corner b. Headings right and down pair the left and top
                // edges, cutting off corner d. As in _0101, the two inside corners stay joined
                // through the cell.
                case GH_Mask._1010:
                    {
                        if (dir_in == GH_Direction.up)
                        {
                            dir_out = GH_Direction.right;
                            vertex_out.X = cell.edge_r;
                            vertex_out.Y = __intrp(cell.vb, cell.vc, threshold, cell.edge_b, cell.edge_t);
                            return true;
                        }

                        if (dir_in == GH_Direction.right)
                        {
                            dir_out = GH_Direction.up;
                            vertex_out.X = __intrp(cell.vd, cell.vc, threshold, cell.edge_l, cell.edge_r);
                            vertex_out.Y = cell.edge_t;
                            return true;
                        }

                        if (dir_in == GH_Direction.left)
                        {
                            dir_out = GH_Direction.down;
                            vertex_out.X = __intrp(cell.va, cell.vb, threshold, cell.edge_l, cell.edge_r);
                            vertex_out.Y = cell.edge_b;
                            return true;
                        }

                        if (dir_in == GH_Direction.down)
                        {
                            dir_out = GH_Direction.left;
                            vertex_out.X = cell.edge_l;
                            vertex_out.Y = __intrp(cell.va, cell.vd, threshold, cell.edge_b, cell.edge_t);
                            return true;
                        }

                        break;
                    }
            }
            // Reached when the mask has no entry for this direction, for example a heading that
            // would enter through an edge the contour does not cross.
            return false;
        }

        /// <summary>
        /// Example: val_0 0.2, val_1 1.0 and threshold 0.6 give t = 0.5, so an edge from 2.0 to 3.0
        /// yields 2.5. The tracer only calls this across edges whose ends fall on opposite sides of
        /// threshold under the mask's strict &gt;, so t stays between 0 and 1 there.
        /// </summary>
        private static Double __intrp(Double val_0, Double val_1, Double threshold, Double physical_0, Double physical_1)
        {
            // Linear interpolation of the threshold crossing between two samples.
            Double t = 0.5;
            // Equal samples keep t at 0.5, the midpoint, instead of dividing by zero.
            if (val_0 != val_1)
                t = (threshold - val_0) / (val_1 - val_0);

            return physical_0 + t * (physical_1 - physical_0);
        }
    }
}
