/*
 * Stores the tags given to each (StationId, Caster) pair in a SQL Server Compact file.
 * CreateDatabase builds the Tags, LiveInfo, Bind and SystemInfo tables; Bind is the link table,
 * and SystemInfo holds the schema version and the times of the last cleanups. An instance keeps
 * one connection open until Dispose. Its constructor runs Shrink, which purges old or orphaned
 * rows on a schedule. Add, Delete and GetTag each first upsert the LiveInfo row, which refreshes
 * its RefTime. Add and Delete then upsert the filtered Self tags and insert or remove the matching
 * Bind rows.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Data;
using System.Data.SqlServerCe;
using System.IO;
using System.Diagnostics;

namespace Alsario.NamaAlert.Model
{
	class LocalDatabaseController : IDisposable
	{
		SqlCeConnection Con;
		InfoControl info;

		public static void CreateDatabase(string path, bool isOverWrite)
		{
			if (path == null)
			{
				throw new ArgumentException("Path");
			}

			// An existing file is deleted when overwriting, and otherwise left untouched with no
			// schema check.
			if (isOverWrite && File.Exists(path))
			{
				File.Delete(path);
			}
			else if (!isOverWrite && File.Exists(path))
			{
				return;
			}

			StringBuilder sb = new StringBuilder();

			sb.Append("Data Source=");
			sb.Append(path);
			sb.Append(";");

			//SQL Compact Database の作成
			using (SqlCeEngine engine = new SqlCeEngine(sb.ToString()))
			{
				engine.CreateDatabase();
			}

			//テーブルの作成
			sb = new StringBuilder();
			// GetConnectionString asserts that the file exists, so it can only be called after
			// engine.CreateDatabase.
			using (SqlCeConnection Con = new SqlCeConnection(GetConnectionString(path)))
			{
				Con.Open();

				// The tables must exist before their indexes are created.
				CreateTable(Con);

				CreateIndex(Con);
			} //using
		} //CreateDatabase

		static void CreateIndex(SqlCeConnection con)
		{
			ConnectionConsistencyCheck(con);

			using (var Command = con.CreateCommand())
			{
				//インデックスの作成
				Command.CommandText = "CREATE INDEX idx_bind_station_id ON Bind(LiveInfoId);";
				Command.ExecuteNonQuery();

				Command.CommandText = "CREATE INDEX idx_bind_tag_id ON Bind(TagsId);";
				Command.ExecuteNonQuery();

				// uq_bind blocks duplicate links. Bind checks for an existing row first, so
				// repeated adds don't violate it.
				Command.CommandText = "CREATE UNIQUE INDEX uq_bind ON Bind(LiveInfoId,TagsId);";
				Command.ExecuteNonQuery();

				Command.CommandText = "CREATE INDEX idx_live_info_station_id ON LiveInfo(StationId);";
				Command.ExecuteNonQuery();

				Command.CommandText = "CREATE INDEX idx_live_info_caster ON LiveInfo(Caster);";
				Command.ExecuteNonQuery();

				Command.CommandText = "CREATE INDEX idx_live_info_ref_time ON LiveInfo(RefTime);";
				Command.ExecuteNonQuery();

				Command.CommandText = "CREATE UNIQUE INDEX uq_live ON LiveInfo(StationId,Caster);";
				Command.ExecuteNonQuery();
			}
		}

		static void CreateTable(SqlCeConnection con)
		{
			ConnectionConsistencyCheck(con);

			StringBuilder sb = new StringBuilder();
			using (var Command = con.CreateCommand())
			{
				//Tagsテーブルの作成
				sb.Append("CREATE TABLE Tags(");
				sb.Append("Id bigint NOT NULL IDENTITY PRIMARY KEY,");
				sb.Append("Value nvarchar(100) NOT NULL UNIQUE,");
				sb.Append("RefTime datetime NOT NULL");
				sb.Append(");");

				Command.CommandText = sb.ToString();
				Command.ExecuteNonQuery();

				//LiveInfoテーブルの作成
				sb = new StringBuilder();
				sb.Append("CREATE TABLE LiveInfo(");
				sb.Append("Id bigint NOT NULL IDENTITY PRIMARY KEY,");
				sb.Append("StationId nvarchar(100) NOT NULL,");
				sb.Append("Caster nvarchar(100) NOT NULL,");
				sb.Append("RefTime datetime NOT NULL");
				sb.Append(");");

				Command.CommandText = sb.ToString();
				Command.ExecuteNonQuery();

				//Bind（関係）テーブルの作成
				sb = new StringBuilder();
				// Bind is created after Tags and LiveInfo because it references them. ON DELETE
				// CASCADE removes links whenever Shrink deletes a tag or a LiveInfo row.
				sb.Append("CREATE TABLE Bind(");
				sb.Append("Id bigint NOT NULL IDENTITY PRIMARY KEY,");
				sb.Append("LiveInfoId bigint NOT NULL REFERENCES LiveInfo(id) ON DELETE CASCADE,");
				sb.Append("TagsId bigint NOT NULL REFERENCES tags(id) ON DELETE CASCADE");
				sb.Append(");");

				Command.CommandText = sb.ToString();
				Command.ExecuteNonQuery();

				//SystemInfoテーブルの作成
				sb = new StringBuilder();
				sb.Append("CREATE TABLE SystemInfo(");
				sb.Append("Id bigint NOT NULL IDENTITY PRIMARY KEY,");
				sb.Append("ParamName nvarchar(100) UNIQUE NOT NULL,");
				sb.Append("ParamValue  nvarchar(100)");
				sb.Append(");");

				Command.CommandText = sb.ToString();
				Command.ExecuteNonQuery();

			}

			// SystemInfo must be seeded here, because InfoControl only updates existing rows and
			// its getters parse what they read.
			InitSysInfo(con);
		}

		static void InitSysInfo(SqlCeConnection con)
		{
			ConnectionConsistencyCheck(con);

			lambda3<object, SqlCeCommand, string, string> SetParam = (Command, Name, Value) =>
				{
					Command.Parameters["@Name"].Value = Name;
					Command.Parameters["@Value"].Value = Value;
					Command.ExecuteNonQuery();
					return null;
				};

			using (var Command = con.CreateCommand())
			{
				Command.CommandText = "INSERT INTO SystemInfo(ParamName,ParamValue) VALUES(@Name,@Value);";
				Command.Parameters.Add("@Name", SqlDbType.NVarChar);
				Command.Parameters.Add("@Value", SqlDbType.NVarChar);
				SetParam(Command, "SchemaMajor", "0");
				SetParam(Command, "SchemaMinor", "1");
				// Both shrink times start at the creation moment, so no cleanup runs until 30 and
				// 150 days later. They are stored with DateTime.ToString and read back with
				// DateTime.Parse, both using the current culture.
				SetParam(Command, "RecentDeepShrink", DateTime.Now.ToString());
				SetParam(Command, "RecentShallowShrink", DateTime.Now.ToString());
			}
		}

		static string GetConnectionString(string Path)
		{
			Trace.Assert(Path != null);
			Trace.Assert(File.Exists(Path));

			return "DATA SOURCE=" + Path + ";";
		}

		static void ConnectionConsistencyCheck(SqlCeConnection con)
		{
			Trace.Assert(con != null);
			Trace.Assert(con.State == ConnectionState.Open);
		}

		public LocalDatabaseController(string Path)
		{
			if (Path == null)
			{
				throw new ArgumentNullException("Path");
			}

			// The file must already exist; call CreateDatabase first.
			if (!File.Exists(Path))
			{
				throw new IOException("ファイルが存在しません");
			}

			Con = new SqlCeConnection();
			Con.ConnectionString = GetConnectionString(Path);
			Con.Open();

			info = new InfoControl(Con);

			// Cleanup runs once, when the controller is opened.
			Shrink();
		}

		public void Add(string StationId, string Caster, IList<TagModel> Tags)
		{
			// Invalid arguments throw inside this try and are caught at once, so bad input becomes
			// a silent no-op.
			try
			{
				if (StationId == null)
				{
					throw new ArgumentNullException("StationId");
				}

				if (Caster == null)
				{
					throw new ArgumentNullException("Caster");
				}

				if (Tags == null)
				{
					throw new ArgumentNullException("Tags");
				}

				if (StationId == "")
				{
					throw new ArgumentException("StationIdが不正です｡");
				}

				if (Caster == "")
				{
					throw new ArgumentException("Casterが不正です｡");
				}
			}
			catch (Exception)
			{
				return;
			}

			ConnectionConsistencyCheck(Con);

			// Creates the LiveInfo row if it is missing and refreshes its RefTime, which keeps it
			// out of the 100-day purge.
			long curtLiveInfoId = GetLiveInfoId(StationId, Caster);

			var pairs = FilterTag(Tags);
			// Fills each pair's A with the Tags Id; Bind needs those ids.
			GetTagList(pairs);

			Bind(curtLiveInfoId, pairs);
		}

		public void Delete(string StationId, string Caster, IList<TagModel> Tags)
		{
			try
			{
				if (StationId == null)
				{
					throw new ArgumentNullException("StationID");
				}

				if (Caster == null)
				{
					throw new ArgumentNullException("Caster");
				}

				if (Tags == null)
				{
					throw new ArgumentNullException("Tags");
				}

				if (StationId == "" || Caster == "")
				{
					throw new ArgumentException();
				}
			}
			catch (Exception)
			{
				return;
			}

			ConnectionConsistencyCheck(Con);

			long Id = GetLiveInfoId(StationId, Caster);

			// Tags named here are upserted, and their RefTime refreshed, even though their links
			// are being removed.
			var pairs = FilterTag(Tags);
			GetTagList(pairs);

			using (var cmd = Con.CreateCommand())
			{
				cmd.CommandText = "DELETE Bind WHERE LiveInfoId=@LiveInfoId AND TagsID=@TagsId;";
				cmd.Parameters.Add("@LiveInfoID", Id);
				cmd.Parameters.Add("@TagsID", SqlDbType.BigInt);

				foreach (var item in pairs)
				{
					cmd.Parameters["@TagsID"].Value = item.A.Value;
					cmd.ExecuteNonQuery();
				}
			}
		}

		/// <summary>
		/// The shallow pass runs when the last one was more than 30 days ago. It deletes tags and
		/// LiveInfo rows that have no Bind link. The deep pass runs after more than 150 days. It
		/// deletes rows whose RefTime is over 100 days old, and the cascade removes their links. It
		/// then compacts the file. For example, with RecentDeepShrink 151 days ago, a tag last used
		/// 120 days ago is deleted.
		/// </summary>
		void Shrink()
		{
			ConnectionConsistencyCheck(Con);

			using (var cmd = Con.CreateCommand())
			{
				//tagsテーブル内の不必要な行検索
				//非必須タグを含めれば、不必要な行が溜まらないのでなし

				//関係の浅い掃除
				DateTime deepShrinked = info.RecentDeepShrink;
				// Both times are read before any update, so the two passes decide independently.
				DateTime shallowShrinked = info.RecentShallowShrink;

				if (shallowShrinked < DateTime.Now.Subtract(new TimeSpan(30, 0, 0, 0)))
				{
					//残骸の削除
					cmd.CommandText = "DELETE Tags WHERE NOT EXISTS(SELECT * FROM Bind WHERE Bind.TagsID=Tags.ID);";
					cmd.ExecuteNonQuery();

					//孤立した局の削除
					cmd.CommandText = "DELETE LiveInfo WHERE NOT EXISTS (SELECT * FROM Bind WHERE LiveInfo.ID=Bind.LiveInfoID)";
					cmd.ExecuteNonQuery();

					info.RecentShallowShrink = DateTime.Now;
				}

				//関係の深い掃除
				if (deepShrinked < DateTime.Now.Subtract(new TimeSpan(150, 0, 0, 0)))
				{
					// @Time is only added in the deep pass; the shallow commands have no
					// parameters.
					cmd.Parameters.Add("@Time", DateTime.Now.Subtract(new TimeSpan(100, 0, 0, 0)));

					//不要な局情報を削除
					cmd.CommandText = "DELETE LiveInfo WHERE RefTime<@Time;";
					cmd.ExecuteNonQuery();

					//100日間参照されなかったタグを削除
					cmd.CommandText = "DELETE Tags WHERE RefTime<@Time;";
					cmd.ExecuteNonQuery();

					//データベースを縮小
					SqlCeEngine engine = null;
					try
					{
						// The connection is closed before the engine works on the file. It is
						// reopened in finally, so the instance still has an open connection even
						// if Shrink throws.
						Con.Close();

						engine = new SqlCeEngine(Con.ConnectionString);
						engine.Shrink();
					}
					finally
					{
						if (engine != null)
						{
							engine.Dispose();
						}

						Con.Open();
					}

					info.RecentDeepShrink = DateTime.Now;
				}
			}
		}

		private void Bind(long LiveInfoID, List<Pair<long?, string>> TagList)
		{
			ConnectionConsistencyCheck(Con);

			lambda2<object, SqlCeCommand, Pair<long?, string>> func = (cmd, TagPair) =>
				{
					cmd.Parameters["@TagsID"].Value = TagPair.A.Value;	//A はかならず値を持っている←宣言済み

					cmd.CommandText = "SELECT Id FROM Bind WHERE LiveInfoId=@LiveInfoId AND TagsID=@TagsId;";

					if (cmd.ExecuteScalar() == null)
					{
						cmd.CommandText = "INSERT INTO Bind(LiveInfoID,TagsID) VALUES(@LiveInfoID,@TagsID)";
						cmd.ExecuteNonQuery();
					}

					return null;
				};

			using (var cmd = Con.CreateCommand())
			{
				cmd.Parameters.Add("@LiveInfoID", LiveInfoID);
				cmd.Parameters.Add("@TagsID", SqlDbType.BigInt);

				foreach (var item in TagList)
				{
					//番組名タグなどがnullで入ってきてしまうので、はじく
					if (item.A.HasValue)
					{
						func(cmd, item);
					}
				}
			}
		}

		/// <summary>
		/// Upserts each tag by Value: an UPDATE of RefTime, then an INSERT only if no row changed,
		/// then a SELECT of the Id, which is written back into the pair's A. Entries with a null B
		/// are left with a null A.
		/// </summary>
		private void GetTagList(List<Pair<long?, string>> TagList)
		{
			lambda2<long?, SqlCeCommand, string> func = (cmd, val) =>
				{
					cmd.Parameters["@Value"].Value = val;
					cmd.Parameters["@Time"].Value = DateTime.Now;

					cmd.CommandText = "UPDATE Tags SET RefTime=@Time WHERE Value=@Value;";

					if (cmd.ExecuteNonQuery() == 0)
					{
						cmd.CommandText = "INSERT INTO Tags(Value,RefTime) VALUES(@Value,@Time);";
						cmd.ExecuteNonQuery();
					}

					cmd.CommandText = "SELECT Id FROM Tags WHERE Value=@Value;";
					return (long?)cmd.ExecuteScalar();
				};

			Trace.Assert(TagList != null);

			using (var cmd = Con.CreateCommand())
			{
				cmd.Parameters.Add("@Value", SqlDbType.NVarChar);
				cmd.Parameters.Add("@Time", SqlDbType.DateTime);

				for (int i = 0; i < TagList.Count; i++)
				{
					if (TagList[i].B != null)
					{
						TagList[i].A = func(cmd, TagList[i].B);
					}
				}
			}
		}

		/// <summary>
		/// Keeps only Self-kind tags that are non-null, at most 20 characters and not blank. For
		/// example, a 21-character value is dropped. A stays null until GetTagList fills it.
		/// </summary>
		private List<Pair<long?, string>> FilterTag(IList<TagModel> Tags)
		{
			List<Pair<long?, string>> res = new List<Pair<long?, string>>();

			var selfTags = from tmp in Tags where tmp.Kind == TagKind.Self select tmp.Value;   //番組名付きタグを便宜上「自局タグ」とする
			foreach (var item in selfTags)
			{
				//不正な入力を弾く
				if (item != null && item.Length <= 20 && item.Trim() != "")
				{
					res.Add(new Pair<long?, string>(null, item));
				}
			}

			return res;
		}

		/// <summary>
		/// Update-then-insert, as in GetTagList. The final SELECT always finds a row, so the cast
		/// to long gets a value; uq_live keeps the pair unique.
		/// </summary>
		long GetLiveInfoId(string StationID, string Caster)
		{
			ConnectionConsistencyCheck(Con);

			using (var Command = Con.CreateCommand())
			{
				Command.Parameters.Add("@StationID", StationID);
				Command.Parameters.Add("@Caster", Caster);
				Command.Parameters.Add("@Time", DateTime.Now);

				//一旦アップデートを仕掛けておいて、アップデートが行われなかったなら新しく追加する
				Command.CommandText = "UPDATE LiveInfo SET RefTime=@Time WHERE StationId=@StationId AND Caster=@Caster;";
				if (Command.ExecuteNonQuery() == 0)
				{
					Command.CommandText = "INSERT INTO LiveInfo(StationID,Caster,RefTime) VALUES(@StationID,@Caster,@Time);";
					Command.ExecuteNonQuery();
				}

				Command.CommandText = "SELECT Id FROM LiveInfo WHERE StationId=@StationId AND Caster=@Caster;";
				return (long)Command.ExecuteScalar();
			}
		}

		/// <summary>
		/// Invalid input returns an empty list. Even a read inserts the LiveInfo row if it is
		/// missing and refreshes its RefTime.
		/// </summary>
		public IList<TagModel> GetTag(string StationId, string Caster)
		{
			try
			{
				if (StationId == null)
				{
					throw new ArgumentNullException("StationID");
				}

				if (Caster == null)
				{
					throw new ArgumentNullException("Caster");
				}

				if (StationId == "" || Caster == "")
				{
					throw new ArgumentException();
				}
			}
			catch (Exception)
			{
				return new List<TagModel>();
			}

			ConnectionConsistencyCheck(Con);
			long LiveInfoID = GetLiveInfoId(StationId, Caster);
			return GetTag(LiveInfoID);
		}

		/// <summary>
		/// Every returned tag is rebuilt as TagKind.Self, the only kind that FilterTag stores.
		/// </summary>
		private IList<TagModel> GetTag(long LiveInfoID)
		{
			List<TagModel> res = new List<TagModel>();

			lambda1<TagModel,string> f_toTagModel = (TagValue) =>
				{
					return new TagModel(TagValue, TagKind.Self);
				};

			using (var cmd = Con.CreateCommand())
			{
				cmd.CommandText = "SELECT Value FROM Tags WHERE EXISTS (SELECT * FROM Bind WHERE LiveInfoId=@LiveInfoId AND Tags.Id=Bind.TagsId);";
				cmd.Parameters.Add("@LiveInfoID", LiveInfoID);

				using (var Reader = cmd.ExecuteReader())
				{
					while (Reader.Read())
					{ 
						res.Add(f_toTagModel(Reader.GetString(0)));
					}
				}
			}

			return res;
		}

		/// <summary>
		/// Mutable pair, so GetTagList can fill A after FilterTag has created the entry.
		/// </summary>
		class Pair<tA, tB>
		{
			public Pair(tA A, tB B)
			{
				this.A = A;
				this.B = B;
			}

			public Pair()
			{
				A = default(tA);
				B = default(tB);
			}

			public tA A{get;set;}
			public tB B{get;set;}
		}

		public void Dispose()
		{	
			if (Con != null)
			{
				Con.Dispose();
			}
		}

		/// <summary>
		/// Reads and writes named SystemInfo values on the controller's open connection.
		/// SetParameter is only an UPDATE, so a row missing from SystemInfo is never created. On
		/// read, a missing row yields null, which makes int.Parse or DateTime.Parse throw.
		/// </summary>
		class InfoControl
		{
			static readonly string GetCommandText;
			static readonly string SetCommandText;

			SqlCeConnection Connection;

			static InfoControl()
			{
				GetCommandText = "SELECT ParamValue FROM SystemInfo WHERE ParamName=@Name;";
				SetCommandText = "UPDATE SystemInfo SET ParamValue=@Value WHERE ParamName=@Name;";
			}

			public InfoControl(SqlCeConnection Connection)
			{
				this.Connection = Connection;
			}

			public int SchemaMajor
			{
				get
				{
					return int.Parse(GetParameter("SchemaMajor"));
				}
			}

			public int SchemaMinor
			{
				get
				{
					return int.Parse(GetParameter("SchemaMinor"));
				}
			}

			public DateTime RecentDeepShrink
			{
				get
				{
					return DateTime.Parse(GetParameter("RecentDeepShrink"));
				}
				set
				{
					SetParameter("RecentDeepShrink", value.ToString());
				}
			}

			public DateTime RecentShallowShrink
			{
				get
				{
					return DateTime.Parse(GetParameter("RecentShallowShrink"));
				}
				set
				{
					SetParameter("RecentShallowShrink", value.ToString());
				}
			}

			string GetParameter(string ParameterName)
			{
				using (var Command = Connection.CreateCommand())
				{
					Command.CommandText = GetCommandText;
					Command.Parameters.Add("@Name", ParameterName);
					return (string)Command.ExecuteScalar();
				}
			}

			void SetParameter(string ParameterName, string ParameterValue)
			{
				using (var Command = Connection.CreateCommand())
				{
					Command.CommandText = SetCommandText;
					Command.Parameters.Add("@Name", ParameterName);
					Command.Parameters.Add("@Value", ParameterValue);
					Command.ExecuteNonQuery();
				}
			}
		}

		/// <summary>
		/// Delegate shapes for the local lambdas; the return type is the first type argument.
		/// </summary>
		delegate tRet lambda2<tRet,tArg0,tArg1>(tArg0 arg0, tArg1 arg1);
		delegate tRet lambda3<tRet, tArg0, tArg1, tArg2>(tArg0 Arg0, tArg1 Arg1, tArg2 Arg2);
		delegate tRet lambda1<tRet, tArg>(tArg Arg);
	}

}
