/*
 * Holds the settings for five parametric shapes (lane, wall foundation, wall, sidewalk and island)
 * as plain objects whose constructors tag the shared base with a template-type value and set
 * starting values. The wall, sidewalk and island build their own child parts at construction and
 * hand each one the parent subrule they received, so a composite and its parts refer to the same
 * parent. Each parameterless constructor passes a null parent. No member computes anything, and
 * every setter stores the value it is given without checks.
 */
namespace AlnoTor
{
    /// <summary>
    /// Lane dimensions, used on its own and also as the lane inside a sidewalk; width, slope and
    /// depth start at zero whichever constructor runs.
    /// </summary>
    public class MiteroModelerParamerticLaneMgd : MiteroModelerParametricTemplateMgd
    {
        public MiteroModelerParamerticLaneMgd(MiteroGradingSubruleMgd parent) : base(parent, MiteroModelerParametricTemplateMgd.MiteroParametricTemplateType.ParametricLane)
        {
            mWidth = 0.0;
            mSlope = 0.0;
            mDepth = 0.0;
        }

        /// <summary>
        /// Passes a null parent and repeats the zero settings itself instead of chaining to the
        /// other constructor, so a change to the starting values has to be made in both
        /// constructors.
        /// </summary>
        public MiteroModelerParamerticLaneMgd() : base(null, MiteroModelerParametricTemplateMgd.MiteroParametricTemplateType.ParametricLane)
        {
            mWidth = 0.0;
            mSlope = 0.0;
            mDepth = 0.0;
        }

        private double mWidth;
        public double Width
        {
            get { return mWidth; }
            set { mWidth = value; }
        }
        private double mSlope;
        public double Slope
        {
            get { return mSlope; }
            set { mSlope = value; }
        }
        private double mDepth;
        public double Depth
        {
            get { return mDepth; }
            set { mDepth = value; }
        }
    }

    /// <summary>
    /// Foundation settings owned by a wall; a new one starts disabled, with width, height and toe
    /// width at zero.
    /// </summary>
    public class MiteroModelerParamerticWallFoundationMgd : MiteroModelerParametricTemplateMgd
    {
        public MiteroModelerParamerticWallFoundationMgd(MiteroGradingSubruleMgd parent) : base(parent, MiteroModelerParametricTemplateMgd.MiteroParametricTemplateType.ParametricWallFoundation)
        {
            mEnableFoundation = false;
            mWidth = 0.0;
            mHeight = 0.0;
            mToeWidth = 0.0;
        }

        public MiteroModelerParamerticWallFoundationMgd() : this(null)
        {
        }

        /// <summary>
        /// Backs IsEnabled; the dimension fields keep their values whether this is true or false.
        /// </summary>
        private bool mEnableFoundation;

        public bool IsEnabled
        {
            get { return mEnableFoundation; }
            set { mEnableFoundation = value; }
        }

        private double mWidth;

        public double Width
        {
            get { return mWidth; }
            set { mWidth = value; }
        }

        private double mHeight;

        public double Height
        {
            get { return mHeight; }
            set { mHeight = value; }
        }

        private double mToeWidth;

        public double ToeWidth
        {
            get { return mToeWidth; }
            set { mToeWidth = value; }
        }
    }

    public class MiteroModelerParamerticWallMgd : MiteroModelerParametricTemplateMgd
    {
        /// <summary>
        /// The numbers are fixed explicitly, so stored or compared values stay stable if members
        /// are reordered.
        /// </summary>
        public enum MiteroParametricWallType
        {
            ParametricStoneWall = 0,
            ParametricWallWithFoundation = 1,
            ParametricBasicWallWithFoundation = 2
        };

        public MiteroModelerParamerticWallMgd(MiteroGradingSubruleMgd parent) : base(parent, MiteroModelerParametricTemplateMgd.MiteroParametricTemplateType.ParametricWall)
        {
            // The foundation receives the wall's own parent, so the parameterless constructor
            // gives both the wall and its foundation a null parent.
            this.Foundation = new MiteroModelerParamerticWallFoundationMgd(parent);
            mCrownWidth = 0.0;
            mHeight = 0.0;
            mFrontSlope = 0.0;
            mBackSlope = 0.0;

        }
        public MiteroModelerParamerticWallMgd() : this(null)
        {
        }

        private double mCrownWidth;
        public double CrownWidth
        {
            get { return mCrownWidth; }
            set { mCrownWidth = value; }
        }

        private double mHeight;
        public double Height
        {
            get { return mHeight; }
            set { mHeight = value; }
        }
        private double mFrontSlope;
        public double FrontSlope
        {
            get { return mFrontSlope; }
            set { mFrontSlope = value; }
        }
        private double mBackSlope;
        public double BackSlope
        {
            get { return mBackSlope; }
            set { mBackSlope = value; }
        }
        /// <summary>
        /// Not set by the constructor, so it starts at the double default of 0.0, the same as the
        /// other dimensions.
        /// </summary>
        private double mFoundationSlope;
        public double FoundationSlope
        {
            get { return mFoundationSlope; }
            set { mFoundationSlope = value; }
        }
        public MiteroParametricWallType WallType
        {
            get { return mWallType; }
            set { mWallType = value; }
        }

        /// <summary>
        /// Never assigned in a constructor, so a new wall holds ParametricStoneWall, the member
        /// whose value is 0.
        /// </summary>
        private MiteroParametricWallType mWallType;

        /// <summary>
        /// A public field rather than a property, so it can be reassigned directly with no accessor
        /// in between; both constructors fill it with a new foundation.
        /// </summary>
        public MiteroModelerParamerticWallFoundationMgd Foundation;
    }



    public class MiteroModelerParamerticSidewalkMgd : MiteroModelerParametricTemplateMgd
    {
        public MiteroModelerParamerticSidewalkMgd(MiteroGradingSubruleMgd parent) : base(parent, MiteroModelerParametricTemplateMgd.MiteroParametricTemplateType.ParametricSidewalk)
        {
            // The two curbs and the lane are separate new objects that share this sidewalk's
            // parent; both curbs start enabled.
            StartCurb = new MiteroModelerStaticTemplateMgd(parent);
            EndCurb = new MiteroModelerStaticTemplateMgd(parent);
            Lane = new MiteroModelerParamerticLaneMgd(parent);
            IsStartCurbEnabled = true;
            IsEndCurbEnabled = true;
        }
        public MiteroModelerParamerticSidewalkMgd() : this(null)
        {
        }

        private MiteroModelerStaticTemplateMgd mStartCurb;

        public MiteroModelerStaticTemplateMgd StartCurb
        {
            get { return mStartCurb; }
            set { mStartCurb = value; }
        }

        private MiteroModelerStaticTemplateMgd mEndCurb;

        public MiteroModelerStaticTemplateMgd EndCurb
        {
            get { return mEndCurb; }
            set { mEndCurb = value; }
        }

        private MiteroModelerParamerticLaneMgd mLane;

        public MiteroModelerParamerticLaneMgd Lane
        {
            get { return mLane; }
            set { mLane = value; }
        }

        /// <summary>
        /// The flag is independent of StartCurb: setting it false leaves the curb object and its
        /// settings in place.
        /// </summary>
        private bool mIsStartCurbEnabled;

        public bool IsStartCurbEnabled
        {
            get { return mIsStartCurbEnabled; }
            set { mIsStartCurbEnabled = value; }
        }

        /// <summary>
        /// Works like the start-curb flag, but for EndCurb.
        /// </summary>
        private bool mIsEndCurbEnabled;

        public bool IsEndCurbEnabled
        {
            get { return mIsEndCurbEnabled; }
            set { mIsEndCurbEnabled = value; }
        }
    }



    public class MiteroModelerParamerticIslandMgd : MiteroModelerParametricTemplateMgd
    {
        public MiteroModelerParamerticIslandMgd(MiteroGradingSubruleMgd parent) : base(parent, MiteroModelerParametricTemplateMgd.MiteroParametricTemplateType.ParametricIsland)
        {
            // The curb shares the island's parent. Only the layer depths are set here; the layer
            // flags keep the bool default, so a new island has both layers turned off.
            Curb = new MiteroModelerStaticTemplateMgd(parent);
            DepthLayer1 = 0.0;
            DepthLayer2 = 0.0;
        }
        public MiteroModelerParamerticIslandMgd() : this(null)
        {
        }

        private MiteroModelerStaticTemplateMgd mCurb;

        public MiteroModelerStaticTemplateMgd Curb
        {
            get { return mCurb; }
            set { mCurb = value; }
        }

        private double mDepthLayer1;

        public double DepthLayer1
        {
            get { return mDepthLayer1; }
            set { mDepthLayer1 = value; }
        }

        private double mDepthLayer2;

        public double DepthLayer2
        {
            get { return mDepthLayer2; }
            set { mDepthLayer2 = value; }
        }

        /// <summary>
        /// Switches layer 1 on or off without touching DepthLayer1, which keeps its value either
        /// way.
        /// </summary>
        private bool mIsLayer1Enabled;

        public bool IsLayer1Enabled
        {
            get { return mIsLayer1Enabled; }
            set { mIsLayer1Enabled = value; }
        }

        /// <summary>
        /// Works like the layer 1 flag, but for DepthLayer2.
        /// </summary>
        private bool mIsLayer2Enabled;

        public bool IsLayer2Enabled
        {
            get { return mIsLayer2Enabled; }
            set { mIsLayer2Enabled = value; }
        }
    }
}
