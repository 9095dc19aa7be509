/*
 * Keeps a local SQL Server Compact database that links a broadcast, identified by a station id and
 * caster pair, to the user's own tags. CreateDatabase builds the file, the Tags, LiveInfo, Bind
 * and SystemInfo tables, their indexes and the starting SystemInfo rows. The constructor calls it
 * when the file is missing, opens one connection that lasts for the object's lifetime, and then
 * runs Shrink. Add, Delete and GetTag each resolve the LiveInfo row first, then filter and upsert
 * tags, and link or unlink them through Bind rows. RefTime values and the SystemInfo shrink dates
 * drive the periodic cleanup in Shrink.
 */
using System;
using System.Linq;
using System.Collections.Generic;
using System.Text;
using System.Data.SqlServerCe;
using System.IO;
using System.Data;
using System.Diagnostics;

namespace Alsario.NamaAlert.Model
{
    internal class LocalDatabaseController : IDisposable
    {
        /// <summary>
        /// When IsOverWrite is false, an existing file is left untouched and no tables are created.
        /// When it is true, the file is deleted and rebuilt. A null Path throws ArgumentException.
        /// </summary>
        public static void CreateDatabase( string Path , bool IsOverWrite )
        {
            if ( Path == null )
            {
                throw new ArgumentException( "Path" );
            }

            //  上書きフラグをもとに既存ファイルを処理
            if ( IsOverWrite && File.Exists( Path ) )
            {
                File.Delete( Path );
            }
            else if ( !IsOverWrite && File.Exists( Path ) )
            {
                return;
            }

            //  DBの新規作成
            StringBuilder sb = new StringBuilder();
            sb.Append( "Data Source=" );
            sb.Append( Path );
            sb.Append( ";" );
            // SqlCeEngine creates the empty database file first. The tables are added afterwards
            // over a normal connection, because GetConnectionString asserts that the file already
            // exists.
            using ( SqlCeEngine Engine = new SqlCeEngine( sb.ToString() ) )
            {
                Engine.CreateDatabase();
            }

            //  テーブルを作成
            sb = new StringBuilder();
            using ( SqlCeConnection con = new SqlCeConnection( GetConnectionString( Path ) ) )
            {
                con.Open();
                // The tables must exist before CreateIndex runs, since every index refers to Bind
                // or LiveInfo columns.
                CreateTable( con );
                CreateIndex( con );
            }
        }
        private static void CreateIndex( SqlCeConnection con )
        {
            ConnectionConsistencyCheck( con );

            using ( SqlCeCommand cmd = con.CreateCommand() )
            {
                cmd.CommandText = "CREATE INDEX idx_bind_station_id ON Bind(LiveInfoId);";
                cmd.ExecuteNonQuery();
                
                cmd.CommandText = "CREATE INDEX idx_bind_tag_id ON Bind(TagsId);";
                cmd.ExecuteNonQuery();

                // The unique index on (LiveInfoId, TagsId) allows each tag to be linked to a given
                // broadcast at most once.
                cmd.CommandText = "CREATE UNIQUE INDEX uq_bind ON Bind(LiveInfoId,TagsId);";
                cmd.ExecuteNonQuery();

                cmd.CommandText = "CREATE INDEX idx_live_info_station_id ON LiveInfo(StationId);";
                cmd.ExecuteNonQuery();

                cmd.CommandText = "CREATE INDEX idx_live_info_caster ON LiveInfo(Caster);";
                cmd.ExecuteNonQuery();

                cmd.CommandText = "CREATE INDEX idx_live_info_ref_time ON LiveInfo(RefTime);";
                cmd.ExecuteNonQuery();

                // A broadcast is identified by its station id and caster pair. This unique index
                // means the SELECT in GetLiveInfoId matches at most one row.
                cmd.CommandText = "CREATE UNIQUE INDEX uq_live ON LiveInfo(StationId,Caster);";
                cmd.ExecuteNonQuery();
            }
        }
        private static void CreateTable( SqlCeConnection con )
        {
            ConnectionConsistencyCheck( con );

            StringBuilder CreateTableText = new StringBuilder();
            using ( SqlCeCommand cmd = con.CreateCommand() )
            {
                // Tag values are unique, so after an upsert GetTagList can look up a tag's single
                // Id by its value.
                CreateTableText.Append( "CREATE TABLE Tags(" );
                CreateTableText.Append( "Id bigint NOT NULL IDENTITY PRIMARY KEY," );
                CreateTableText.Append( "Value nvarchar(100) NOT NULL UNIQUE," );
                CreateTableText.Append( "RefTime datetime NOT NULL" );
                CreateTableText.Append( ");" );
                cmd.CommandText = CreateTableText.ToString();
                cmd.ExecuteNonQuery();

                CreateTableText = new StringBuilder();
                CreateTableText.Append( "CREATE TABLE LiveInfo(" );
                CreateTableText.Append( "Id bigint NOT NULL IDENTITY PRIMARY KEY," );
                CreateTableText.Append( "StationId nvarchar(100) NOT NULL," );
                CreateTableText.Append( "Caster nvarchar(100) NOT NULL," );
                CreateTableText.Append( "RefTime datetime NOT NULL" );
                CreateTableText.Append( ");" );
                cmd.CommandText = CreateTableText.ToString();
                cmd.ExecuteNonQuery();

                CreateTableText = new StringBuilder();
                // Bind links LiveInfo rows to Tags rows. ON DELETE CASCADE removes a link when
                // either side is deleted, so the age-based deletes in Shrink also drop the
                // matching links.
                CreateTableText.Append( "CREATE TABLE Bind(" );
                CreateTableText.Append( "Id bigint NOT NULL IDENTITY PRIMARY KEY," );
                CreateTableText.Append( "LiveInfoId bigint NOT NULL REFERENCES LiveInfo(id) ON DELETE CASCADE," );
                CreateTableText.Append( "TagsId bigint NOT NULL REFERENCES tags(id) ON DELETE CASCADE" );
                CreateTableText.Append( ");" );
                cmd.CommandText = CreateTableText.ToString();
                cmd.ExecuteNonQuery();

                CreateTableText = new StringBuilder();
                // SystemInfo holds named settings as text; InfoControl reads and writes them by
                // name.
                CreateTableText.Append( "CREATE TABLE SystemInfo(" );
                CreateTableText.Append( "Id bigint NOT NULL IDENTITY PRIMARY KEY," );
                CreateTableText.Append( "ParamName nvarchar(100) UNIQUE NOT NULL," );
                CreateTableText.Append( "ParamValue  nvarchar(100)" );
                CreateTableText.Append( ");" );
                cmd.CommandText = CreateTableText.ToString();
                cmd.ExecuteNonQuery();
            }

            //  システム情報の初期化
            InitSysInfo( con );
        }
        private static void InitSysInfo( SqlCeConnection con )
        {
            ConnectionConsistencyCheck( con );

            // Reuses one prepared insert command, setting both parameters and executing once for
            // each named value.
            lambda3<object , SqlCeCommand , string , string> SetInitialParameter = ( Command , Name , Value ) =>
                {
                    Command.Parameters[ "@Name" ].Value = Name;
                    Command.Parameters[ "@Value" ].Value = Value;
                    Command.ExecuteNonQuery();

                    return null;
                };

            using ( SqlCeCommand cmd = con.CreateCommand() )
            {
                cmd.CommandText = "INSERT INTO SystemInfo(ParamName,ParamValue) VALUES(@Name,@Value);";
                cmd.Parameters.Add( "@Name" , SqlDbType.NVarChar );
                cmd.Parameters.Add( "@Value" , SqlDbType.NVarChar );

                SetInitialParameter( cmd , "SchemaMajor" , "0" );
                SetInitialParameter( cmd , "SchemaMinor" , "1" );
                // Both shrink dates start at creation time. The first shallow shrink therefore
                // runs more than 30 days after the database is made, and the first deep shrink
                // more than 150 days after.
                SetInitialParameter( cmd , "RecentDeepShrink" , DateTime.Now.ToString() );
                SetInitialParameter( cmd , "RecentShallowShrink" , DateTime.Now.ToString() );
            }
        }
        
        private static string GetConnectionString( string Path )
        {
            Trace.Assert( Path != null );
            Trace.Assert( File.Exists( Path ) );

            return "DATA SOURCE=" + Path + ";";
        }
        /// <summary>
        /// Every database helper calls this first; the connection must exist and be open.
        /// </summary>
        private static void ConnectionConsistencyCheck( SqlCeConnection con )
        {
            Trace.Assert( con != null );
            Trace.Assert( con.State == ConnectionState.Open );
        }
        public LocalDatabaseController( string Path )              
        {
            if ( Path == null )
            {
                throw new ArgumentNullException( "Path" );
            }

            //  初回実行時、ストレージを作成
            if ( !File.Exists( Path ) )
            {
                new FileInfo( Path );
                // The file is known to be missing at this point, so the overwrite flag deletes
                // nothing. The call creates the tables, the indexes and the SystemInfo rows.
                CreateDatabase( Path , true );
            }

            //  コネクションを作成
            Con = new SqlCeConnection();
            Con.ConnectionString = GetConnectionString( Path );
            // This connection stays open until Dispose and is shared by every later method.
            // Shrink, run at the end of construction, closes it and reopens it.
            Con.Open();

            //  システムインフォメーションのインスタンスを作成
            info = new InfoControl( Con );

            //  データベースに対して圧縮を行う
            Shrink();
        }

        public void Add( string StationId , string Caster , IList<TagKind> Tags )
        {
            // Invalid arguments make Add return quietly. Each exception is caught at once, so the
            // caller sees no error and nothing is written.
            try
            {
                if ( StationId == null )
                {
                    throw new ArgumentNullException( "StationId" );
                }
                if ( Caster == null )
                {
                    throw new ArgumentNullException( "Caster" );
                }
                if ( Tags == null )
                {
                    throw new ArgumentNullException( "Tags" );
                }
                if ( StationId == "" )
                {
                    throw new ArgumentException( "StationIdが不正です｡" );
                }
                if ( Caster == "" )
                {
                    throw new ArgumentException( "Casterが不正です｡" );
                }
            }
            catch ( Exception )
            {
                return;
            }

            ConnectionConsistencyCheck( Con );

            // LiveInfoの取得
            long LiveInfoId = GetLiveInfoId( StationId , Caster );

            // Addの前にフィルタを掛ける
            List<Pair<long? , string>> FilteredTagPairList = FilterTag( Tags );
            // FilterTag yields pairs that have only their text set. GetTagList fills in each
            // pair's Tags Id, creating the row or refreshing its RefTime, and Bind then links
            // those ids to the broadcast.
            GetTagList( FilteredTagPairList );

            // Bind
            Bind( LiveInfoId , FilteredTagPairList );
        }

        public void Delete( string StationId , string Caster , IList<TagKind> Tags )
        {
            // As in Add, null or empty arguments end the call silently.
            try
            {
                if ( StationId == null ) { throw new ArgumentNullException( "StationID" ); }
                if ( Caster == null ) { throw new ArgumentNullException( "Caster" ); }
                if ( Tags == null ) { throw new ArgumentNullException( "Tags" ); }
                if ( StationId == "" || Caster == "" ) { throw new ArgumentException(); }
            }
            catch ( Exception )
            {
                return;
            }

            ConnectionConsistencyCheck( Con );

            // Resolving ids goes through the same upsert path as Add. A delete therefore also
            // creates any missing LiveInfo or Tags row and refreshes their RefTime.
            long LiveInfoId = GetLiveInfoId( StationId , Caster );

            // 削除の前にフィルタを掛ける
            List<Pair<long? , string>> FilteredTag = FilterTag( Tags );
            GetTagList( FilteredTag );

            using ( SqlCeCommand cmd = Con.CreateCommand() )
            {
                cmd.CommandText = "DELETE Bind WHERE LiveInfoId=@LiveInfoId AND TagsID=@TagsId;";
                cmd.Parameters.Add( "@LiveInfoID" , LiveInfoId );
                cmd.Parameters.Add( "@TagsID" , SqlDbType.BigInt );

                // Every filtered pair has non-null text, so GetTagList has set its id and A.Value
                // can be read. Deleting a link that does not exist affects no rows.
                foreach ( var i in FilteredTag )
                {
                    cmd.Parameters[ "@TagsID" ].Value = i.A.Value;
                    cmd.ExecuteNonQuery();
                }
            }
        }

        private void Shrink()
        {
            ConnectionConsistencyCheck( Con );

            // データベース圧縮ルーチン
            using ( SqlCeCommand cmd = Con.CreateCommand() )
            {
                // The shallow pass runs when the last one is more than 30 days old, and the deep
                // pass when the last one is more than 150 days old. For example, if the last deep
                // shrink was 160 days ago, rows untouched for more than 100 days are deleted and
                // the file is compacted.
                DateTime RecentDeepShrink = info.RecentDeepShrink;
                DateTime RecentShallowShrink = info.RecentShallowShrink;

                // 浅い圧縮かけてみる
                if ( RecentShallowShrink < DateTime.Now.Subtract( new TimeSpan( 30 , 0 , 0 , 0 ) ) )
                {
                    // 削除された配信系にかかっているタグを片付ける
                    cmd.CommandText = "DELETE Tags WHERE NOT EXISTS(SELECT * FROM Bind WHERE Bind.TagsID=Tags.ID);";
                    // Removes tags that no Bind row references. The next statement does the same
                    // for LiveInfo rows, so linked data is never touched by this pass.
                    cmd.ExecuteNonQuery();

                    // もう使われていない配信をけす
                    cmd.CommandText = "DELETE LiveInfo WHERE NOT EXISTS (SELECT * FROM Bind WHERE LiveInfo.ID=Bind.LiveInfoID)";
                    cmd.ExecuteNonQuery();

                    // 情報を更新
                    info.RecentShallowShrink = DateTime.Now;
                }

                // 深い圧縮(コネクション先断)
                if ( RecentDeepShrink < DateTime.Now.Subtract( new TimeSpan( 150 , 0 , 0 , 0 ) ) )
                {
                    //  古い情報を削除する
                    cmd.Parameters.Add( "@Time" , DateTime.Now.Subtract( new TimeSpan( 100 , 0 , 0 , 0 ) ) );
                    // @Time is the cutoff 100 days back. Deleting old LiveInfo and Tags rows
                    // cascades to their Bind rows, so no links to deleted rows remain.
                    cmd.CommandText = "DELETE LiveInfo WHERE RefTime<@Time;";
                    cmd.ExecuteNonQuery();

                    cmd.CommandText = "DELETE Tags WHERE RefTime<@Time;";
                    cmd.ExecuteNonQuery();

                    SqlCeEngine Engine = null;
                    try
                    {
                        // The shared connection is closed before compacting and reopened in the
                        // finally block. Con is therefore open again for the other methods even
                        // when the shrink throws.
                        Con.Close();
                        Engine = new SqlCeEngine( Con.ConnectionString );
                        Engine.Shrink();
                    }
                    finally
                    {
                        if ( Engine != null ) { Engine.Dispose(); }
                        Con.Open();
                    }

                    //  情報を更新
                    info.RecentDeepShrink = DateTime.Now;
                }
            }
        }

        /// <summary>
        /// Reads and writes SystemInfo values by name over the controller's shared connection,
        /// parsing them into ints or DateTimes.
        /// </summary>
        private class InfoControl
        {
            private SqlCeConnection Connection;
            static readonly string GetCommandText;
            static readonly string SetCommandText;

            static InfoControl()
            {
                GetCommandText = "SELECT ParamValue FROM SystemInfo WHERE ParamName=@Name;";
                SetCommandText = "UPDATE SystemInfo SET ParamValue=@Value WHERE ParamName=@Name;";
            }

            public InfoControl( SqlCeConnection Connection )
            {
                this.Connection = Connection;
            }

            public int SchemaMajor { get { return int.Parse( GetParameter( "SchemaMajor" ) ); } }
            public int SchemaMinor { get { return int.Parse( GetParameter( "SchemaMinor" ) ); } }
            public DateTime RecentDeepShrink
            {
                // Dates are stored with DateTime.ToString and read back with DateTime.Parse, so
                // both use the current culture's format.
                get { return DateTime.Parse( GetParameter( "RecentDeepShrink" ) ); }
                set { SetParameter( "RecentDeepShrink" , value.ToString() ); }
            }
            public DateTime RecentShallowShrink
            {
                get { return DateTime.Parse( GetParameter( "RecentShallowShrink" ) ); }
                set { SetParameter( "RecentShallowShrink" , value.ToString() ); }
            }

            private string GetParameter( string ParameterName )
            {
                using ( SqlCeCommand cmd = Connection.CreateCommand() )
                {
                    cmd.CommandText = GetCommandText;
                    cmd.Parameters.Add( "@Name" , ParameterName );
                    // ExecuteScalar returns the ParamValue text, or null when no row has that
                    // name.
                    return (string)cmd.ExecuteScalar();
                }
            }
            private void SetParameter( string ParameterName , string ParameterValue )
            {
                using ( SqlCeCommand cmd = Connection.CreateCommand() )
                {
                    cmd.CommandText = SetCommandText;
                    cmd.Parameters.Add( "@Name" , ParameterName );
                    cmd.Parameters.Add( "@Value" , ParameterValue );
                    // This is an UPDATE only, so a name with no existing row changes nothing. Only
                    // names inserted by InitSysInfo can be set.
                    cmd.ExecuteNonQuery();
                }
            }
        }

        // テンポラりリ変数
        private class Pair<tA , tB>
        {
            /// <summary>
            /// In this class A holds a Tags Id and B holds the tag text; A stays null until
            /// GetTagList looks the id up.
            /// </summary>
            public Pair( tA A , tB B )
            {
                this.A = A;
                this.B = B;
            }
            public Pair()
            {
                A = default( tA );
                B = default( tB );
            }

            public tA A { get; set; }
            public tB B { get; set; }
        }

        private void Bind( long LiveInfoID , List<Pair<long? , string>> TagList )
        {
            ConnectionConsistencyCheck( Con );

            // データの合致をチェックし、ない場合はBindする
            lambda2<object , SqlCeCommand , Pair<long? , string>> Convergence = ( cmd , TagPair ) =>
            {
                // Both commands share the parameters added once outside the lambda; only @TagsID
                // changes from tag to tag. The SELECT check turns a repeated bind of the same tag
                // into a no-op rather than an insert against the unique index.
                cmd.Parameters[ "@TagsID" ].Value = TagPair.A.Value;

                // 合致をチェック
                cmd.CommandText = "SELECT Id FROM Bind WHERE LiveInfoId=@LiveInfoId AND TagsID=@TagsId;";
                if ( cmd.ExecuteScalar() == null )
                {
                    cmd.CommandText = "INSERT INTO Bind(LiveInfoID,TagsID) VALUES(@LiveInfoID,@TagsID)";
                    cmd.ExecuteNonQuery();
                }

                return null;
            };

            using ( SqlCeCommand cmd = Con.CreateCommand() )
            {
                cmd.Parameters.Add( "@LiveInfoID", LiveInfoID );
                cmd.Parameters.Add( "@TagsID" , SqlDbType.BigInt );
                foreach ( var TagsPair in TagList )
                {
                    // Pairs that have no id are skipped.
                    if ( TagsPair.A != null )
                    {
                        Convergence( cmd , TagsPair );
                    }
                }
            }
        }
        private void GetTagList( List<Pair<long? , string>> TagList )
        {
            System.Diagnostics.Trace.Assert( TagList != null );

            //  Tagテーブルに対して登録とIDの取得をして
            lambda2<long? , SqlCeCommand , string> InsertTag = ( cmd , val ) =>
            {
                cmd.Parameters[ "@Value" ].Value = val;
                cmd.Parameters[ "@Time" ].Value = DateTime.Now;
                // 値を更新
                cmd.CommandText = "UPDATE Tags SET RefTime=@Time WHERE Value=@Value;";
                // The UPDATE refreshes the RefTime of an existing tag. When no row matched, the
                // tag is inserted instead, and in either case the Id is then read back by value.
                // For a new tag the sequence is UPDATE (0 rows), INSERT, SELECT.
                if ( cmd.ExecuteNonQuery() == 0 )
                {
                    // 値が存在していなかったので登録
                    cmd.CommandText = "INSERT INTO Tags(Value,RefTime) VALUES(@Value,@Time);";
                    cmd.ExecuteNonQuery();
                }

                // そして登録したタグのIDを受け取る
                cmd.CommandText = "SELECT Id FROM Tags WHERE Value=@Value;";
                return (long?)(cmd.ExecuteScalar());
            };

            //  取得したタグのIDを設定
            using ( SqlCeCommand cmd = Con.CreateCommand() )
            {
                cmd.Parameters.Add( "@Value" , SqlDbType.NVarChar );
                cmd.Parameters.Add( "@Time" , SqlDbType.DateTime );

                for ( int i = 0 ; i < TagList.Count ; i++ )
                {
                    // Pairs with null text keep a null id.
                    if ( TagList[ i ].B != null )
                    {
                        TagList[ i ].A= InsertTag( cmd , TagList[ i ].B );
                    }
                }
            }
        }
        private List<Pair<long? , string>> FilterTag( IList<TagKind> Tags )
        {
            // Addの前にフィルタを掛ける
            List<Pair<long? , string>> tmpTags = new List<Pair<long? , string>>();
            // Only Self tags are kept; tags of any other type in the input are ignored.
            var SelfTags = Tags.Where( tmp => tmp.Type == TagType.Self ).Select( tmp => tmp.Value );
            foreach ( var i in SelfTags ) 
            {
                // 文字が空か長すぎる場合は登録できない
                if ( i != null && i.Length <= 20 && i.Trim() != "" )
                {
                    // タグを登録
                    tmpTags.Add( new Pair<long? , string>( null , i ) );
                }
            }

            return tmpTags;
        }
        private long GetLiveInfoId( string StationID , string Caster )
        {
            ConnectionConsistencyCheck( Con );

            using ( SqlCeCommand cmd = Con.CreateCommand() )
            {
                // まずはデータを登録する
                cmd.Parameters.Add( "@StationID" , StationID );
                cmd.Parameters.Add( "@Caster" , Caster );
                cmd.Parameters.Add( "@Time" , DateTime.Now );

                //  RecentTimeを更新
                cmd.CommandText = "UPDATE LiveInfo SET RefTime=@Time WHERE StationId=@StationId AND Caster=@Caster;";
                // Same upsert pattern as for tags: refresh RefTime, insert when nothing matched,
                // then read the Id. The unique (StationId, Caster) index means the SELECT finds a
                // single row.
                if ( cmd.ExecuteNonQuery() == 0 )
                {
                    // データの登録
                    cmd.CommandText = "INSERT INTO LiveInfo(StationID,Caster,RefTime) VALUES(@StationID,@Caster,@Time);";
                    cmd.ExecuteNonQuery();
                }

                cmd.CommandText = "SELECT Id FROM LiveInfo WHERE StationId=@StationId AND Caster=@Caster;";
                return (long)cmd.ExecuteScalar();
            }
        }

        public IList<TagKind> GetTag( string StationId , string Caster )
        {
            // Invalid arguments return an empty list. Valid ones go through GetLiveInfoId, so
            // reading tags also creates a missing broadcast row and refreshes its RefTime.
            try 
            {
                if ( StationId == null ) { throw new ArgumentNullException( "StationID" ); }
                if ( Caster == null ) { throw new ArgumentNullException( "Caster" ); }
                if ( StationId == "" || Caster == "" ) { throw new ArgumentException(); }
            }
            catch ( Exception )
            {
                return new List<TagKind>();
            }

            ConnectionConsistencyCheck( Con );

            // LiveInfoのIDを取得
            long LiveInfoID = GetLiveInfoId( StationId , Caster );

            // TagIDからタグのIDの取得
            return GetTag( LiveInfoID );
        }

        private IList<TagKind> GetTag( long LiveInfoID )
        {
            List<TagKind> Result = new List<TagKind>();

            lambda1<TagKind , string> ConvertTagInfo = ( TagValue ) =>
                {
                    return new TagKind( TagValue , TagType.Self );
                };

            using ( SqlCeCommand cmd = Con.CreateCommand() )
            {
                // Returns the text of each tag linked to the broadcast once, in no stated order,
                // and wraps each one as a Self tag.
                cmd.CommandText = "SELECT Value FROM Tags WHERE EXISTS (SELECT * FROM Bind WHERE LiveInfoId=@LiveInfoId AND Tags.Id=Bind.TagsId);";
                cmd.Parameters.Add( "@LiveInfoID" , LiveInfoID );
                using ( SqlCeDataReader Data = cmd.ExecuteReader() )
                {
                    while ( Data.Read() )
                    {
                        Result.Add( ConvertTagInfo( Data.GetString( 0 ) ) );
                    }
                }
            }

            return Result;
        }

        /// <summary>
        /// Releases only the shared connection; InfoControl uses that same connection and holds
        /// nothing of its own.
        /// </summary>
        public void Dispose()
        {
            if ( Con != null )
            {
                Con.Dispose();
            }
        }

        private SqlCeConnection Con;
        private InfoControl info;

        /// <summary>
        /// Generic delegates used for the local lambdas. The first type argument is the return type
        /// and the rest are the argument types.
        /// </summary>
        private delegate tRet lambda2<tRet , tArg0 , tArg1>( tArg0 arg0 , tArg1 arg1 );
        private delegate tRet lambda3<tRet , tArg0 , tArg1 , tArg2>( tArg0 Arg0 , tArg1 Arg1 , tArg2 Arg2 );
        private delegate tRet lambda1<tRet , tArg>( tArg Arg );
    }

    /// <summary>
    /// Pairs a tag's text with its type. The controller stores only Self tags, and GetTag returns
    /// every tag as Self.
    /// </summary>
    public class TagKind
    {
        public TagKind( string Value , TagType Type )
        {
            this.Value = Value;
            this.Type = Type;
        }

        public string Value { get; private set; }
        public TagType Type { get; private set; }
    }
}
