Imports pmInterface
Imports pmError

Imports pmInterface.XMLInterface
Imports pmInterface.XMLInterface.XMLTypes
Imports pmStruct.DBItemTypes
Imports pmStruct.Codes
Imports pmStruct.RiskEvents
Imports pmResources

Partial Public Class dspVersion

    ''' <summary>
    ''' Applies every 2.0 revision step that the stored database lacks, oldest first. Each block
    ''' tests the stored revision on its own rather than as an ElseIf. This method never changes
    ''' mRevision, so a database at 2.0.133 runs every step from 134 to 214 in one call. No error is
    ''' handled here. If a routine throws, the run stops: earlier steps stay applied and later ones
    ''' do not run.
    ''' </summary>
    Private Sub CheckMainUpdate20point0()
        ' The block runs only when the main version is below 2, or is exactly 2 with a minor
        ' version of 0 or less. A 2.1 database, or any database at main version 3 or above, skips
        ' every step here. Both sides of the inner And are plain comparisons, so its lack of
        ' short-circuiting changes nothing.
        If mMainVersion <= 2 AndAlso _
              Not (mMainVersion = 2 And mMinorVersion > 0) Then

            ' A step for revision N runs when the stored revision is strictly below N. For
            ' example, a stored 2.0.210 runs only the 211, 212, 213 and 214 steps. A stored
            ' 2.0.214 or later runs none of them and leaves mVersionUpdated as it was.
            If (mRevision < 134) Then
                ' Each step logs first, then announces, then runs its routine, so the log and
                ' listeners see a step before any change it makes. If the routine throws, that
                ' step's flag line is not reached.
                PexErrorLog.Write("Apply 2.0.134 Version Upgrade")
                ' The event carries the fixed string "Database" and the same version text as the
                ' log line. Handlers run synchronously before the routine below, so an exception
                ' thrown by a handler ends the run before this step's routine starts, just as a
                ' failing routine would.
                RaiseEvent ApplyingDBUpdate("Database", "Version 2.0.134")
                ' This is the only routine in this method that does not follow the
                ' PerformMainUpdate naming pattern, so a search for that pattern alone misses this
                ' step. A database stored below 2.0.134 reaches this call before any other 2.0
                ' step.
                UpdateRankingStrategyNames2p0p134()
                ' The flag is only ever set to True in this method, never back to False, and each
                ' block sets it on its own. A run that applies any single step, such as only the
                ' 214 step for a stored 2.0.213, ends with it True.
                mVersionUpdated = True
            End If

            ' There is no step for 2.0.135, so the thresholds go from 134 straight to 136. A
            ' stored 2.0.134 or 2.0.135 begins here, and a stored 2.0.133 runs the 134 step and
            ' then this one.
            If (mRevision < 136) Then
                PexErrorLog.Write("Apply 2.0.136 Version Upgrade")
                RaiseEvent ApplyingDBUpdate("Database", "Version 2.0.136")
                ' By the time this routine runs, every lower step that the stored revision called
                ' for has already returned in this call. The blocks are tested top to bottom, and
                ' a throw in any of them would have ended the run before this point.
                PerformMainUpdate2p0p136()
                mVersionUpdated = True
            End If

            ' Each test reads mRevision again when it is reached, so the comparison uses whatever
            ' value the field holds at that moment, not a copy taken when the method began.
            If (mRevision < 137) Then
                PexErrorLog.Write("Apply 2.0.137 Version Upgrade")
                RaiseEvent ApplyingDBUpdate("Database", "Version 2.0.137")
                PerformMainUpdate2p0p137()
                mVersionUpdated = True
            End If

            ' Worked example: a stored 2.0.137 skips the 134, 136 and 137 blocks and makes this
            ' its first step, then goes on through every later threshold up to 214.
            If (mRevision < 138) Then
                PexErrorLog.Write("Apply 2.0.138 Version Upgrade")
                RaiseEvent ApplyingDBUpdate("Database", "Version 2.0.138")
                PerformMainUpdate2p0p138()
                mVersionUpdated = True
            End If

            If (mRevision < 139) Then
                PexErrorLog.Write("Apply 2.0.139 Version Upgrade")
                RaiseEvent ApplyingDBUpdate("Database", "Version 2.0.139")
                PerformMainUpdate2p0p139()
                mVersionUpdated = True
            End If

            ' The revision is compared on its own, without the main or minor version. A database
            ' at main version 1 that passes the outer test is still matched against these
            ' thresholds by its revision number alone, so a 1.x database with revision 150 would
            ' begin at the 151 step.
            If (mRevision < 140) Then
                PexErrorLog.Write("Apply 2.0.140 Version Upgrade")
                RaiseEvent ApplyingDBUpdate("Database", "Version 2.0.140")
                PerformMainUpdate2p0p140()
                mVersionUpdated = True
            End If

            If (mRevision < 141) Then
                PexErrorLog.Write("Apply 2.0.141 Version Upgrade")
                RaiseEvent ApplyingDBUpdate("Database", "Version 2.0.141")
                PerformMainUpdate2p0p141()
                mVersionUpdated = True
            End If

            ' Nothing in this method records which steps have run. Whether a second call repeats
            ' steps already applied depends on mRevision having been moved on elsewhere between
            ' the calls.
            If (mRevision < 142) Then
                PexErrorLog.Write("Apply 2.0.142 Version Upgrade")
                RaiseEvent ApplyingDBUpdate("Database", "Version 2.0.142")
                PerformMainUpdate2p0p142()
                mVersionUpdated = True
            End If

            If (mRevision < 143) Then
                PexErrorLog.Write("Apply 2.0.143 Version Upgrade")
                RaiseEvent ApplyingDBUpdate("Database", "Version 2.0.143")
                PerformMainUpdate2p0p143()
                mVersionUpdated = True
            End If

            ' The threshold, the log text and the event text of each block are three separate
            ' literals. Adding or copying a block means changing all three together, or the log
            ' and listeners report a different revision from the one the test guards.
            If (mRevision < 144) Then
                PexErrorLog.Write("Apply 2.0.144 Version Upgrade")
                RaiseEvent ApplyingDBUpdate("Database", "Version 2.0.144")
                PerformMainUpdate2p0p144()
                mVersionUpdated = True
            End If

            If (mRevision < 145) Then
                PexErrorLog.Write("Apply 2.0.145 Version Upgrade")
                RaiseEvent ApplyingDBUpdate("Database", "Version 2.0.145")
                PerformMainUpdate2p0p145()
                mVersionUpdated = True
            End If

            ' Because every block is a separate If, the order of the blocks is the order the
            ' routines run in for an old database. Moving this block above the 145 block, for
            ' instance, would run the 146 routine before the 145 routine for a stored 2.0.144.
            If (mRevision < 146) Then
                PexErrorLog.Write("Apply 2.0.146 Version Upgrade")
                RaiseEvent ApplyingDBUpdate("Database", "Version 2.0.146")
                PerformMainUpdate2p0p146()
                mVersionUpdated = True
            End If

            If (mRevision < 147) Then
                PexErrorLog.Write("Apply 2.0.147 Version Upgrade")
                RaiseEvent ApplyingDBUpdate("Database", "Version 2.0.147")
                PerformMainUpdate2p0p147()
                ' Both routines belong to 2.0.147 and share one threshold. 147b always runs right
                ' after 147, and a database already at 147 runs neither.
                PerformMainUpdate2p0p147b()
                ' The flag is set only after 147b returns. A stored 2.0.146 or lower makes two
                ' routine calls in this block for a single log line and a single event.
                mVersionUpdated = True
            End If

            ' Worked example: a stored 2.0.147 skips every block up to and including the 147 pair,
            ' so its first step in this method is this one.
            If (mRevision < 148) Then
                PexErrorLog.Write("Apply 2.0.148 Version Upgrade")
                RaiseEvent ApplyingDBUpdate("Database", "Version 2.0.148")
                PerformMainUpdate2p0p148()
                mVersionUpdated = True
            End If

            If (mRevision < 149) Then
                PexErrorLog.Write("Apply 2.0.149 Version Upgrade")
                RaiseEvent ApplyingDBUpdate("Database", "Version 2.0.149")
                PerformMainUpdate2p0p149()
                mVersionUpdated = True
            End If

            If (mRevision < 150) Then
                PexErrorLog.Write("Apply 2.0.150 Version Upgrade")
                RaiseEvent ApplyingDBUpdate("Database", "Version 2.0.150")
                PerformMainUpdate2p0p150()
                mVersionUpdated = True
            End If

            ' Worked example: a stored 2.0.150 runs 62 blocks, 151 to 195 and then 198 to 214.
            ' That is 62 log lines and 62 events, but only 61 routine calls, since the 186 block
            ' calls none.
            If (mRevision < 151) Then
                PexErrorLog.Write("Apply 2.0.151 Version Upgrade")
                RaiseEvent ApplyingDBUpdate("Database", "Version 2.0.151")
                PerformMainUpdate2p0p151()
                mVersionUpdated = True
            End If

            If (mRevision < 152) Then
                PexErrorLog.Write("Apply 2.0.152 Version Upgrade")
                RaiseEvent ApplyingDBUpdate("Database", "Version 2.0.152")
                PerformMainUpdate2p0p152()
                mVersionUpdated = True
            End If

            If (mRevision < 153) Then
                PexErrorLog.Write("Apply 2.0.153 Version Upgrade")
                RaiseEvent ApplyingDBUpdate("Database", "Version 2.0.153")
                PerformMainUpdate2p0p153()
                mVersionUpdated = True
            End If

            ' A stored 2.0.133 raises 78 events by the end of this method: one for 134, sixty for
            ' 136 to 195 and seventeen for 198 to 214. It makes 78 routine calls as well, since
            ' the extra 147b call offsets the empty 186 step.
            If (mRevision < 154) Then
                PexErrorLog.Write("Apply 2.0.154 Version Upgrade")
                RaiseEvent ApplyingDBUpdate("Database", "Version 2.0.154")
                PerformMainUpdate2p0p154()
                mVersionUpdated = True
            End If

            If (mRevision < 155) Then
                PexErrorLog.Write("Apply 2.0.155 Version Upgrade")
                RaiseEvent ApplyingDBUpdate("Database", "Version 2.0.155")
                PerformMainUpdate2p0p155()
                mVersionUpdated = True
            End If

            If (mRevision < 156) Then
                PexErrorLog.Write("Apply 2.0.156 Version Upgrade")
                RaiseEvent ApplyingDBUpdate("Database", "Version 2.0.156")
                PerformMainUpdate2p0p156()
                mVersionUpdated = True
            End If

            ' Worked example: a stored 2.0.156 makes this its first step and runs 56 blocks in
            ' all, thirty-nine from 157 to 195 and seventeen from 198 to 214.
            If (mRevision < 157) Then
                PexErrorLog.Write("Apply 2.0.157 Version Upgrade")
                RaiseEvent ApplyingDBUpdate("Database", "Version 2.0.157")
                PerformMainUpdate2p0p157()
                mVersionUpdated = True
            End If

            If (mRevision < 158) Then
                PexErrorLog.Write("Apply 2.0.158 Version Upgrade")
                RaiseEvent ApplyingDBUpdate("Database", "Version 2.0.158")
                PerformMainUpdate2p0p158()
                mVersionUpdated = True
            End If

            If (mRevision < 159) Then
                PexErrorLog.Write("Apply 2.0.159 Version Upgrade")
                RaiseEvent ApplyingDBUpdate("Database", "Version 2.0.159")
                PerformMainUpdate2p0p159()
                mVersionUpdated = True
            End If

            If (mRevision < 160) Then
                PexErrorLog.Write("Apply 2.0.160 Version Upgrade")
                RaiseEvent ApplyingDBUpdate("Database", "Version 2.0.160")
                PerformMainUpdate2p0p160()
                mVersionUpdated = True
            End If

            If (mRevision < 161) Then
                PexErrorLog.Write("Apply 2.0.161 Version Upgrade")
                ' When no handler is attached, RaiseEvent does nothing, so the run applies the
                ' same steps whether or not anything listens for progress.
                RaiseEvent ApplyingDBUpdate("Database", "Version 2.0.161")
                PerformMainUpdate2p0p161()
                mVersionUpdated = True
            End If

            If (mRevision < 162) Then
                PexErrorLog.Write("Apply 2.0.162 Version Upgrade")
                RaiseEvent ApplyingDBUpdate("Database", "Version 2.0.162")
                PerformMainUpdate2p0p162()
                mVersionUpdated = True
            End If

            If (mRevision < 163) Then
                PexErrorLog.Write("Apply 2.0.163 Version Upgrade")
                RaiseEvent ApplyingDBUpdate("Database", "Version 2.0.163")
                PerformMainUpdate2p0p163()
                mVersionUpdated = True
            End If

            If (mRevision < 164) Then
                PexErrorLog.Write("Apply 2.0.164 Version Upgrade")
                RaiseEvent ApplyingDBUpdate("Database", "Version 2.0.164")
                PerformMainUpdate2p0p164()
                mVersionUpdated = True
            End If

            If (mRevision < 165) Then
                PexErrorLog.Write("Apply 2.0.165 Version Upgrade")
                RaiseEvent ApplyingDBUpdate("Database", "Version 2.0.165")
                PerformMainUpdate2p0p165()
                mVersionUpdated = True
            End If

            If (mRevision < 166) Then
                PexErrorLog.Write("Apply 2.0.166 Version Upgrade")
                RaiseEvent ApplyingDBUpdate("Database", "Version 2.0.166")
                PerformMainUpdate2p0p166()
                mVersionUpdated = True
            End If

            If (mRevision < 167) Then
                PexErrorLog.Write("Apply 2.0.167 Version Upgrade")
                RaiseEvent ApplyingDBUpdate("Database", "Version 2.0.167")
                PerformMainUpdate2p0p167()
                mVersionUpdated = True
            End If

            If (mRevision < 168) Then
                PexErrorLog.Write("Apply 2.0.168 Version Upgrade")
                RaiseEvent ApplyingDBUpdate("Database", "Version 2.0.168")
                PerformMainUpdate2p0p168()
                mVersionUpdated = True
            End If

            ' Worked example: a stored 2.0.168 starts here and runs 44 blocks, twenty-seven from
            ' 169 to 195 and seventeen from 198 to 214.
            If (mRevision < 169) Then
                PexErrorLog.Write("Apply 2.0.169 Version Upgrade")
                RaiseEvent ApplyingDBUpdate("Database", "Version 2.0.169")
                PerformMainUpdate2p0p169()
                mVersionUpdated = True
            End If

            If (mRevision < 170) Then
                PexErrorLog.Write("Apply 2.0.170 Version Upgrade")
                RaiseEvent ApplyingDBUpdate("Database", "Version 2.0.170")
                PerformMainUpdate2p0p170()
                mVersionUpdated = True
            End If

            If (mRevision < 171) Then
                PexErrorLog.Write("Apply 2.0.171 Version Upgrade")
                RaiseEvent ApplyingDBUpdate("Database", "Version 2.0.171")
                PerformMainUpdate2p0p171()
                mVersionUpdated = True
            End If

            If (mRevision < 172) Then
                PexErrorLog.Write("Apply 2.0.172 Version Upgrade")
                RaiseEvent ApplyingDBUpdate("Database", "Version 2.0.172")
                PerformMainUpdate2p0p172()
                mVersionUpdated = True
            End If

            If (mRevision < 173) Then
                ' The log write comes first in every block, so after a run ends in an exception
                ' the last Apply line written names the step during which it was raised, unless
                ' the log write itself was what failed.
                PexErrorLog.Write("Apply 2.0.173 Version Upgrade")
                RaiseEvent ApplyingDBUpdate("Database", "Version 2.0.173")
                PerformMainUpdate2p0p173()
                mVersionUpdated = True
            End If

            If (mRevision < 174) Then
                PexErrorLog.Write("Apply 2.0.174 Version Upgrade")
                RaiseEvent ApplyingDBUpdate("Database", "Version 2.0.174")
                PerformMainUpdate2p0p174()
                mVersionUpdated = True
            End If

            If (mRevision < 175) Then
                PexErrorLog.Write("Apply 2.0.175 Version Upgrade")
                RaiseEvent ApplyingDBUpdate("Database", "Version 2.0.175")
                PerformMainUpdate2p0p175()
                mVersionUpdated = True
            End If

            If (mRevision < 176) Then
                PexErrorLog.Write("Apply 2.0.176 Version Upgrade")
                RaiseEvent ApplyingDBUpdate("Database", "Version 2.0.176")
                PerformMainUpdate2p0p176()
                mVersionUpdated = True
            End If

            If (mRevision < 177) Then
                PexErrorLog.Write("Apply 2.0.177 Version Upgrade")
                RaiseEvent ApplyingDBUpdate("Database", "Version 2.0.177")
                PerformMainUpdate2p0p177()
                mVersionUpdated = True
            End If

            If (mRevision < 178) Then
                PexErrorLog.Write("Apply 2.0.178 Version Upgrade")
                RaiseEvent ApplyingDBUpdate("Database", "Version 2.0.178")
                PerformMainUpdate2p0p178()
                mVersionUpdated = True
            End If

            If (mRevision < 179) Then
                PexErrorLog.Write("Apply 2.0.179 Version Upgrade")
                RaiseEvent ApplyingDBUpdate("Database", "Version 2.0.179")
                PerformMainUpdate2p0p179()
                mVersionUpdated = True
            End If

            If (mRevision < 180) Then
                PexErrorLog.Write("Apply 2.0.180 Version Upgrade")
                RaiseEvent ApplyingDBUpdate("Database", "Version 2.0.180")
                PerformMainUpdate2p0p180()
                mVersionUpdated = True
            End If

            ' Worked example: a stored 2.0.180 runs 32 blocks from here on, fifteen up to 195 and
            ' seventeen from 198, with 31 routine calls because the 186 block has none.
            If (mRevision < 181) Then
                PexErrorLog.Write("Apply 2.0.181 Version Upgrade")
                RaiseEvent ApplyingDBUpdate("Database", "Version 2.0.181")
                PerformMainUpdate2p0p181()
                mVersionUpdated = True
            End If

            If (mRevision < 182) Then
                PexErrorLog.Write("Apply 2.0.182 Version Upgrade")
                RaiseEvent ApplyingDBUpdate("Database", "Version 2.0.182")
                PerformMainUpdate2p0p182()
                mVersionUpdated = True
            End If

            If (mRevision < 183) Then
                PexErrorLog.Write("Apply 2.0.183 Version Upgrade")
                RaiseEvent ApplyingDBUpdate("Database", "Version 2.0.183")
                PerformMainUpdate2p0p183()
                mVersionUpdated = True
            End If

            If (mRevision < 184) Then
                PexErrorLog.Write("Apply 2.0.184 Version Upgrade")
                RaiseEvent ApplyingDBUpdate("Database", "Version 2.0.184")
                PerformMainUpdate2p0p184()
                mVersionUpdated = True
            End If

            If (mRevision < 185) Then
                PexErrorLog.Write("Apply 2.0.185 Version Upgrade")
                RaiseEvent ApplyingDBUpdate("Database", "Version 2.0.185")
                PerformMainUpdate2p0p185()
                mVersionUpdated = True
            End If

            ' No routine runs for 2.0.186. A database at 185 or lower still logs, announces and
            ' flags the run as updated at this step.
            If (mRevision < 186) Then
                PexErrorLog.Write("Apply 2.0.186 Version Upgrade")
                RaiseEvent ApplyingDBUpdate("Database", "Version 2.0.186")
                ' This is the only block whose flag line is reached with no routine call at all,
                ' so for this step the flag and the event report an upgrade that makes no change
                ' within this method.
                mVersionUpdated = True
            End If

            ' Worked example: a stored 2.0.186 skips the empty step above and starts here, running
            ' the 26 blocks from 187 to 195 and 198 to 214, each with one routine call.
            If (mRevision < 187) Then
                PexErrorLog.Write("Apply 2.0.187 Version Upgrade")
                RaiseEvent ApplyingDBUpdate("Database", "Version 2.0.187")
                PerformMainUpdate2p0p187()
                mVersionUpdated = True
            End If

            If (mRevision < 188) Then
                PexErrorLog.Write("Apply 2.0.188 Version Upgrade")
                RaiseEvent ApplyingDBUpdate("Database", "Version 2.0.188")
                PerformMainUpdate2p0p188()
                mVersionUpdated = True
            End If

            If (mRevision < 189) Then
                PexErrorLog.Write("Apply 2.0.189 Version Upgrade")
                RaiseEvent ApplyingDBUpdate("Database", "Version 2.0.189")
                PerformMainUpdate2p0p189()
                mVersionUpdated = True
            End If

            If (mRevision < 190) Then
                PexErrorLog.Write("Apply 2.0.190 Version Upgrade")
                RaiseEvent ApplyingDBUpdate("Database", "Version 2.0.190")
                PerformMainUpdate2p0p190()
                mVersionUpdated = True
            End If

            If (mRevision < 191) Then
                PexErrorLog.Write("Apply 2.0.191 Version Upgrade")
                RaiseEvent ApplyingDBUpdate("Database", "Version 2.0.191")
                PerformMainUpdate2p0p191()
                mVersionUpdated = True
            End If

            If (mRevision < 192) Then
                PexErrorLog.Write("Apply 2.0.192 Version Upgrade")
                RaiseEvent ApplyingDBUpdate("Database", "Version 2.0.192")
                PerformMainUpdate2p0p192()
                mVersionUpdated = True
            End If

            If (mRevision < 193) Then
                PexErrorLog.Write("Apply 2.0.193 Version Upgrade")
                RaiseEvent ApplyingDBUpdate("Database", "Version 2.0.193")
                PerformMainUpdate2p0p193()
                mVersionUpdated = True
            End If

            ' Worked example: a stored 2.0.193 runs this block and the 195 block, then jumps to
            ' 198, for 19 blocks in all.
            If (mRevision < 194) Then
                PexErrorLog.Write("Apply 2.0.194 Version Upgrade")
                RaiseEvent ApplyingDBUpdate("Database", "Version 2.0.194")
                PerformMainUpdate2p0p194()
                mVersionUpdated = True
            End If

            If (mRevision < 195) Then
                PexErrorLog.Write("Apply 2.0.195 Version Upgrade")
                RaiseEvent ApplyingDBUpdate("Database", "Version 2.0.195")
                PerformMainUpdate2p0p195()
                mVersionUpdated = True
            End If

            ' The thresholds jump from 195 to 198, with no step for 196 or 197. A database at 195,
            ' 196 or 197 runs the 198 step next.
            If (mRevision < 198) Then
                PexErrorLog.Write("Apply 2.0.198 Version Upgrade")
                RaiseEvent ApplyingDBUpdate("Database", "Version 2.0.198")
                ' A stored 2.0.196 or 2.0.197 runs exactly seventeen steps, this one through 214,
                ' and none of the routines above this point.
                PerformMainUpdate2p0p198()
                mVersionUpdated = True
            End If

            If (mRevision < 199) Then
                PexErrorLog.Write("Apply 2.0.199 Version Upgrade")
                RaiseEvent ApplyingDBUpdate("Database", "Version 2.0.199")
                PerformMainUpdate2p0p199()
                mVersionUpdated = True
            End If

            If (mRevision < 200) Then
                PexErrorLog.Write("Apply 2.0.200 Version Upgrade")
                RaiseEvent ApplyingDBUpdate("Database", "Version 2.0.200")
                PerformMainUpdate2p0p200()
                mVersionUpdated = True
            End If

            If (mRevision < 201) Then
                PexErrorLog.Write("Apply 2.0.201 Version Upgrade")
                RaiseEvent ApplyingDBUpdate("Database", "Version 2.0.201")
                PerformMainUpdate2p0p201()
                mVersionUpdated = True
            End If

            If (mRevision < 202) Then
                PexErrorLog.Write("Apply 2.0.202 Version Upgrade")
                RaiseEvent ApplyingDBUpdate("Database", "Version 2.0.202")
                PerformMainUpdate2p0p202()
                mVersionUpdated = True
            End If

            If (mRevision < 203) Then
                PexErrorLog.Write("Apply 2.0.203 Version Upgrade")
                RaiseEvent ApplyingDBUpdate("Database", "Version 2.0.203")
                PerformMainUpdate2p0p203()
                mVersionUpdated = True
            End If

            ' Worked example: a stored 2.0.203 starts here and runs the eleven blocks from 204 to
            ' 214.
            If (mRevision < 204) Then
                PexErrorLog.Write("Apply 2.0.204 Version Upgrade")
                RaiseEvent ApplyingDBUpdate("Database", "Version 2.0.204")
                PerformMainUpdate2p0p204()
                mVersionUpdated = True
            End If

            If (mRevision < 205) Then
                PexErrorLog.Write("Apply 2.0.205 Version Upgrade")
                RaiseEvent ApplyingDBUpdate("Database", "Version 2.0.205")
                PerformMainUpdate2p0p205()
                mVersionUpdated = True
            End If

            If (mRevision < 206) Then
                PexErrorLog.Write("Apply 2.0.206 Version Upgrade")
                RaiseEvent ApplyingDBUpdate("Database", "Version 2.0.206")
                PerformMainUpdate2p0p206()
                mVersionUpdated = True
            End If

            If (mRevision < 207) Then
                PexErrorLog.Write("Apply 2.0.207 Version Upgrade")
                RaiseEvent ApplyingDBUpdate("Database", "Version 2.0.207")
                PerformMainUpdate2p0p207()
                mVersionUpdated = True
            End If

            If (mRevision < 208) Then
                PexErrorLog.Write("Apply 2.0.208 Version Upgrade")
                RaiseEvent ApplyingDBUpdate("Database", "Version 2.0.208")
                PerformMainUpdate2p0p208()
                mVersionUpdated = True
            End If

            If (mRevision < 209) Then
                PexErrorLog.Write("Apply 2.0.209 Version Upgrade")
                RaiseEvent ApplyingDBUpdate("Database", "Version 2.0.209")
                PerformMainUpdate2p0p209()
                mVersionUpdated = True
            End If

            ' The method returns nothing, so a caller learns what it did only from
            ' mVersionUpdated, the ApplyingDBUpdate events and the log lines.
            If (mRevision < 210) Then
                PexErrorLog.Write("Apply 2.0.210 Version Upgrade")
                RaiseEvent ApplyingDBUpdate("Database", "Version 2.0.210")
                PerformMainUpdate2p0p210()
                mVersionUpdated = True
            End If

            If (mRevision < 211) Then
                PexErrorLog.Write("Apply 2.0.211 Version Upgrade")
                RaiseEvent ApplyingDBUpdate("Database", "Version 2.0.211")
                PerformMainUpdate2p0p211()
                mVersionUpdated = True
            End If

            If (mRevision < 212) Then
                PexErrorLog.Write("Apply 2.0.212 Version Upgrade")
                RaiseEvent ApplyingDBUpdate("Database", "Version 2.0.212")
                PerformMainUpdate2p0p212()
                mVersionUpdated = True
            End If

            If (mRevision < 213) Then
                PexErrorLog.Write("Apply 2.0.213 Version Upgrade")
                RaiseEvent ApplyingDBUpdate("Database", "Version 2.0.213")
                PerformMainUpdate2p0p213()
                mVersionUpdated = True
            End If

            ' New revisions go after this block with a higher threshold. Keeping the order
            ' ascending lets an older database meet every step between its revision and the
            ' newest.
            If (mRevision < 214) Then
                ' Worked example: a stored 2.0.213 reaches this block as its only step, writing
                ' one log line, raising one event and making one routine call.
                PexErrorLog.Write("Apply 2.0.214 Version Upgrade")
                RaiseEvent ApplyingDBUpdate("Database", "Version 2.0.214")
                PerformMainUpdate2p0p214()
                ' After this block, for a database that passed the outer test, mVersionUpdated is
                ' True if the flag was already True or the stored revision is below 214 here.
                ' Otherwise it keeps the value it had before the call.
                mVersionUpdated = True
            End If

        End If
    End Sub

End Class
