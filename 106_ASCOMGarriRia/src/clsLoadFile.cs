/*
 * Parses firmware stored as S-record text in a resource into two byte images, reads a version
 * string from it, and lets callers test and read back fixed-size blocks. readSformDataFile fills
 * both images with 0xff, then walks the resource line by line through readLineData. readLineData
 * checks each line with checksum and decodes hex with getHexToBin. Lines are skipped until a
 * recognized header record, data records are stored into fmdata2k or fmdata128 by address, and the
 * next record returning 0 triggers version extraction. checkBlunk and getData index the same
 * images by block number, so they see loaded data only after readSformDataFile has run.
 */
using System;
using System.Text;
using System.Windows.Forms;
using System.IO;
using System.Reflection;

namespace ASCOM.GarriRia
{
    // ファーム更新用に作成
    class clsLoadFile
    {
        public static int SIZE2kB = 1024 * 1024;	// 1MB
        public static int SIZE128B = 128;

        // 0908 データ読み込み用
        public byte[] fmdata128 = new byte[8192];
        /// <summary>
        /// Holds 1,048,576 bytes, the span of the 20-bit offset that readLineData keeps from
        /// addresses 0xFFB00000 to 0xFFFFFFFF.
        /// </summary>
        public byte[] fmdata2k = new byte[SIZE2kB];
        /// <summary>
        /// Set only by readSformDataFile, from the text after '=' in the version block, or to "" or
        /// "0.0" when that block is unusable.
        /// </summary>
        public string strVersion;	// 更新時のバージョンが書き込まれてあるはず
        public float dVersion;		// 最新バージョンの数値に変換したもの
        /// <summary>
        /// ファームファイルの存在確認
        /// 見つからなければメッセージを表示する
        /// </summary>
        /// <param name="fname"></param>
        /// <returns></returns>
        public bool loadFirme(string fname)
        {
            bool ret = false;


            // ファイル存在チェック
            if (!System.IO.File.Exists(fname))
            {
                // ファイルなし
                string s = "ファイルが見つかりません(" + fname + ")";
                MessageBox.Show(s, "Polarie U アップデート");
                return ret;
            }
            return ret;
        }

        public int readSformDataFile()
        {
            int rt = 0;

            // Sレコード読み込み

            bool bStart = false;
            // バイト配列に初期化
            for (int i = 0; i < fmdata128.Length; i++)
            {
                // Unwritten bytes stay 0xff, so checkBlunk treats a block that is all 0xff as
                // empty.
                fmdata128[i] = 0xff;
            }
            for (int i = 0; i < fmdata2k.Length; i++)
            {
                fmdata2k[i] = 0xff;
            }
            // リソースからデータを読み込む
            Assembly assembly = Assembly.GetExecutingAssembly();
            string str = @"AccessToFilesInProject.Resources.WLU0230";
            assembly.GetManifestResourceStream(str);

            // The whole resource is one string. Splitting on '\n' and trimming each piece also
            // removes a trailing '\r', and blank pieces fail the checksum and give -4.
            string strAll = ASCOM.GarriRia.Properties.Resources.WLU0230;
            string line;	// ファイルの1行分の読取り用
            char[] clf = new char[1];
            clf[0] = '\n';

            foreach (string strRow in strAll.Split(clf))
            {
                line = strRow.Trim();

                // チェックサム等は別の関数で検査する
                // ファイルから読み込み（チェックサムをチェック）して
                rt = readLineData(line);

                // Every line before the one yielding 100 is ignored whatever its result, errors
                // included.
                if (bStart == false)
                {
                    // 100ならデータ開始
                    if (rt == 100)
                    {
                        bStart = true;
                    }
                    continue;
                }
                // 1以上ならデータレコードなので継続
                if (rt > 0)
                {
                    continue;
                }
                // 負ならエラーで終了
                if (rt != 0)
                {
                    break;
                }

                #region // VWU情報取得

                int ixe;
                byte[] barry;
                string strLine;
                string[] str1;
                char[] tci = new char[1];
                char[] ceq = new char[1];

                // VWU情報取得
                for (ixe = 0; fmdata2k[ixe] != 0x00; ixe++)
                {
                    if (ixe > 31)
                    {
                        break;
                    }
                }
                // Only 17 to 30 bytes of text are accepted. Otherwise the version is cleared and
                // parsing ends.
                if (ixe < 17 || ixe > 30)
                {
                    strVersion = "";
                    dVersion = 0.0f;
                    break;
                }

                barry = new byte[ixe];
                for (int ixa = 0; ixa < barry.Length; ixa++)
                {
                    barry[ixa] = fmdata2k[ixa];
                }
                strLine = Encoding.ASCII.GetString(barry);

                tci[0] = (char)0x00;
                strLine = strLine.Trim(tci);	// ヌルを削除

                ceq[0] = (char)'=';

                // For text like key=1.23 the split gives two parts and dVersion becomes 1.23. Text
                // with no '=' or with more than one gives "0.0".
                str1 = strLine.Split(ceq);
                if (str1.Length == 2)
                {
                    strVersion = str1[1];
                    try
                    {
                        // Invariant culture makes '.' the decimal point whatever the machine's
                        // locale.
                        dVersion = float.Parse(strVersion, System.Globalization.CultureInfo.InvariantCulture);
                    }
                    catch (Exception)
                    {
                        // 変換失敗
                        strVersion = "0.0";
                        dVersion = 0.0f;
                    }
                    break;
                }
                strVersion = "0.0";
                dVersion = 0.0f;
                break;
                #endregion
            }
            // If no header was ever found, -4 from the last line is kept and any other result
            // becomes -5.
            if (bStart == false)
            {
                if (rt != -4)
                {
                    rt = -5;
                }
            }
            return rt;
        }

        // readSformDataFile内で行ごとに呼ぶ
        // 1行ごとにファームファイルを分析し変数に格納する
        // 100			ファームファイルのヘッダー
        // 0			OK
        // 1以上		データレコード
        // -1			Sレコードの種類が不正
        // -2			アドレスエラー、VWU情報データじゃない
        // -3			データ文字列にエラー
        // -4			チェックサムエラー、Sレコードではない
        private int readLineData(string buf)
        {
            // -4 is the default, so a checksum failure or a line not starting with 'S' returns it
            // before any other check.
            int rt = -4;

            // Done first, which also keeps empty lines from reaching buf[0].
            if (checksum(buf) == false)
            {
                return rt;
            }
            // ここから先はチェックサムエラーがあったら行わない

            // 先頭がSレコード フォームデータファイルの形式
            if (buf[0] != 'S')
            {
                return rt;
            }
            // The second character sets how many hex digits of address follow the count byte: S1
            // gives 4, S2 gives 6, S3 gives 8.
            switch (buf[1])
            {
                case '0':	// ヘッダーレコード
                    rt = 0;	// ヘッダーレコード
                    break;
                case '1':	// 2バイトアドレス
                    rt = 4;	// アドレス桁数
                    break;
                case '2':	// 3バイトアドレス
                    rt = 6;	// アドレス桁数
                    break;
                case '3':	// 4バイトアドレス
                    rt = 8;	// アドレス桁数
                    break;
                case '7':	// スタートアドレスレコード
                case '8':	// スタートアドレスレコード
                case '9':	// スタートアドレスレコード
                    rt = 0;	// ヘッダーレコード
                    break;
                default:
                    rt = -1;	// エラー
                    break;
            }
            // S0, S7, S8 and S9 all reach this branch. A record returns 100 only if its count is
            // at least 12 and both fixed character positions match the hex text compared below;
            // the rest return 0.
            if (rt == 0)
            {	// ヘッダーレコード
                // VWU情報検査
                int hex = (int)getHexToBin(buf, 2, 2);	// データ有効範囲
                if (hex >= 12)
                {
                    // ASCIIコード検査
                    if (buf.Substring(8, 4) == "574C")
                    {
                        // hex * 2 - 4 selects the six characters ending just before the checksum
                        // pair, that is, the last three data bytes.
                        if (buf.Substring(hex * 2 - 4, 6) == "6D6F74")
                        {
                            rt = 100;	// Polarierファームコーディング
                        }
                    }
                }
                return rt;
            }
            if (rt < 0)
            {
                return rt;
            }
            // アドレス抽出
            int hex1 = (int)getHexToBin(buf, 2, 2);
            if (hex1 < 0)
            {
                return -3;
            }
            // Reads rt hex digits from position 4. For S3 that is 8 digits, a full 32-bit address.
            long adrs = getHexToBin(buf, 4, rt);
            if (adrs < 0)
            {
                return -3;
            }

            // バイナリ変換、バイト列に格納
            bool b2kb = false;
            // S1 and S2 addresses top out at 0xFFFF and 0xFFFFFF, below both ranges. As a result
            // only S3 records are stored, and the rest return -2.
            uint iadrs = (uint)adrs;
            uint adrs0 = 0;
            if (iadrs >= 0xfe000000 && iadrs <= 0xfe0000ff)
            {	// 2KB用ファームファイル
                rt = 10;	// アドレス用
            }
            else if (iadrs >= 0xffb00000 && iadrs <= 0xffffffff)
            {	// 2KB用ファームファイル
                // Keeps the low 20 bits as the offset into fmdata2k: 0xFFB00000 maps to 0 and
                // 0xFFFFFFFF to 0xFFFFF.
                adrs0 = iadrs & 0x0fffff;
                b2kb = true;		// 2kバイトブロック単位
            }
            else
            {
                return -2; // アドレスエラー
            }
            if (rt > 0)
            {
                int ix = 0;
                // For an S3 record, ixa starts at 10 and reads from position 12, the first data
                // byte, stopping before the checksum. A count of 0x15 ends the loop at 42, so 16
                // bytes are stored.
                for (int ixa = rt + 2; ixa < hex1 * 2; ixa += 2)
                {
                    int v = (int)getHexToBin(buf, ixa + 2, 2);
                    if (v >= 0)
                    {
                        // 格納
                        if (b2kb)
                        {
                            fmdata2k[adrs0 + ix] = (byte)v;
                        }
                        else
                        {
                            fmdata128[adrs0 + ix] = (byte)v;
                        }
                        ix++;
                    }
                    else
                    {
                        // 16チェック失敗
                        return -3;
                    }
                }
            }
            return rt;
        }

        /// <summary>
        /// Returns true when any of the 128 bytes of fmdata2k starting at address is not 0xff,
        /// meaning the block holds data. address + 127 must lie inside the 1 MB image.
        /// </summary>
        public bool checkBlunk(int address)
        {
            bool rt = false;
            int num = 128;
            int adr = address;
            for (int ix = 0; ix < num; ix++)
            {
                if (fmdata2k[adr + ix] != 0xff)
                {
                    rt = true;
                    break;
                }
            }
            return rt;
        }

        /// <summary>
        /// 2 KB blocks are numbered from the top: block 0 starts at 2048 * 511 = 1,046,528, the
        /// last 2 KB of fmdata2k, and block 511 starts at 0. 128-byte blocks use blkno &amp; 0x3f,
        /// so 64 blocks cover the 8192 bytes of fmdata128 and block 64 wraps to 0.
        /// </summary>
        public bool checkBlunk(bool b2kblk, int blkno)
        {
            bool rt = false;
            uint num = (b2kblk) ? (uint)2048 : (uint)128;

            if (b2kblk == true)
            {
                uint adr = num * (uint)(511 - blkno);
                for (int ix = 0; ix < num; ix++)
                {
                    if (fmdata2k[adr + ix] != 0xff)
                    {
                        rt = true;
                        break;
                    }
                }
            }
            else
            {
                uint adr = num * ((uint)blkno & 0x3f);
                for (int ix = 0; ix < num; ix++)
                {
                    if (fmdata128[adr + ix] != 0xff)
                    {
                        rt = true;
                        break;
                    }
                }
            }
            return rt;
        }

        // num文字を2桁ずつ取り16進数チェック
        // ixまでスキップ
        // -1なら無効
        private long getHexToBin(string buf, int ix, int num)
        {
            // Builds the value one byte per two characters, high digit first: "1F" gives 31 and
            // "0203" gives 0x0203. Subtracting 7 maps 'A' to 10. Lowercase letters exceed 0x0f,
            // and characters below '0' wrap to large unsigned values, so any of these yields -1.
            bool chk = true;
            long val = 0;
            for (int ixa = 0; ixa < num; ixa += 2)
            {
                val <<= 8;
                uint v1 = 0;
                for (int ixb = 0; ixb < 2; ixb++)
                {
                    v1 <<= 4;
                    uint v2 = (uint)(buf[ixa + ixb + ix] - '0');
                    if (v2 > 9)
                    {
                        v2 -= 'A' - '0' - 10;
                    }
                    if (v2 > 0x0f || v2 < 0)
                    {
                        chk = false;
                        break;
                    }
                    v1 += v2;
                }
                val |= (long)v1;
                if (chk == false)
                {
                    break;
                }
            }
            if (chk == false)
            {
                val = -1;
            }
            return val;
        }

        // 1行がチェックサム適性かどうか
        // 正しいならtrue
        private bool checksum(string buf)
        {
            // Adds every byte pair after the type characters, including the checksum byte itself,
            // and requires the low byte of the sum to be 0xff. For example, S1030000FC sums
            // 0x03+0x00+0x00+0xFC = 0xFF and passes. Any non-hex character forces false.
            bool chk = false;
            bool er = false;
            int num = buf.Length;
            int sum = 0;
            for (int ix = 2; ix < num; ix += 2)
            {
                int v1 = 0;
                for (int ixa = 0; ixa < 2; ixa++)
                {
                    v1 <<= 4;
                    int v2 = (int)(buf[ix + ixa] - '0');
                    if (v2 > 9)
                    {
                        v2 -= 'A' - '0' - 10;
                    }
                    if (v2 > 0x0f || v2 < 0)
                    {
                        er = true;
                        break;
                    }
                    v1 += v2;
                }
                sum += v1;
                if (er == true)
                {
                    break;
                }
            }
            sum &= 0xff;
            if (sum == 0xff)
            {
                chk = true;		// チェック成功
            }
            if (er == true)
            {
                chk = false;	// チェック失敗
            }
            return chk;
        }

        public byte getData(int adrs)
        {
            // Reads one byte of fmdata2k by absolute offset, with no bounds check other than the
            // array's own.
            return fmdata2k[adrs];
        }

        /// <summary>
        /// Uses the same block numbering as checkBlunk(bool, int), so ix is the offset inside the
        /// block and should stay below 2048 or 128.
        /// </summary>
        public int getData(bool b2kblk, int blkno, int ix)
        {
            int data;
            uint num = (b2kblk) ? (uint)2048 : (uint)128;

            if (b2kblk == true)
            {
                uint adr = num * (uint)(511 - blkno);
                data = fmdata2k[adr + ix];
            }
            else
            {
                uint adr = num * ((uint)blkno & 0x3f);
                data = fmdata128[adr + ix];
            }
            return data;
        }
    }
}
