/*
 * Makes police peds that the player aims at surrender or flee. Every tick it scans nearby peds,
 * and for each unarmed cop within 50 units that the player is targeting it plays threat and fear
 * speech and moves the cop into a separate relationship group. With a configured chance, the cop
 * then drops its best weapon and cowers, raises its hands or flees. Settings are read once from an
 * INI file in the constructor.
 */
using System;
using System.Linq;
using GTA;
using GTA.Native;
using GTA.Math;
using System.Windows.Forms;

namespace Cop_Surrender
{
    public class CopSurrenderScript : Script
    {
        private ScriptSettings config;
        /// <summary>
        /// Group hash from the constructor; once a cop is moved into it, the COP group test fails,
        /// so each cop is handled at most once.
        /// </summary>
        private int surrender;
        /// <summary>
        /// Percent threshold against a 0..100 roll; with 30, rolls 0..30 pass, which is 31 of 101
        /// outcomes.
        /// </summary>
        private int chance = 30;
        private int dropgun = 1;
        private int surrenderDuration = -1;
        private String[] copdialogue = 
        new String[] {
        "GENERIC_SHOCKED_MED",
        "GENERIC_SHOCKED_HIGH",
        "GENERIC_FRIGHTENED_HIGH",
        "GENERIC_FRIGHTENED_MED",
        };
        private String[] playerdialogue =
        new String[] {
        "SHOUT_THREATEN_PED",
        "SHOUT_THREATEN_GANG",
        "GENERIC_INSULT_HIGH",
        };
        
        public CopSurrenderScript()
        {
            Tick += OnTick;
            Interval = 10;
            surrender = World.AddRelationshipGroup("surrendercop");
            config = ScriptSettings.Load("scripts\\Cop_Surrender.ini");
            chance = config.GetValue( "Config", "Chance_for_cop_surrender" , 30);
            dropgun = config.GetValue( "Config", "Drop_weapon" , 1 );
            surrenderDuration = config.GetValue( "Config", "Surrender_Cower_duration",-1 );

        }
        public void OnTick(Object sender, EventArgs e)
        {
            Ped[] nearbyPeds = World.GetNearbyPeds(Game.Player.Character, 5000f); 
            if(Game.Player.IsAiming == true) {  
                int i;
                for(i = 0; i < nearbyPeds.Length;i ++) {
                    if(Game.Player.IsTargetting(nearbyPeds[i]) 
                    && nearbyPeds[i].Weapons.Current.Hash.Equals(WeaponHash.Unarmed) 
                    && nearbyPeds[i].RelationshipGroup == Function.Call<int>(Hash.GET_HASH_KEY, "COP")
                    && World.GetDistance(nearbyPeds[i].Position, Game.Player.Character.Position) < 50f){
                        // Indexes 0..2 and 0..3, because rannum includes its upper bound, match
                        // the 3 player lines and the 4 cop lines.
                        PlayDialogue(Game.Player.Character, playerdialogue[rannum(0,2)]);
                        PlayDialogue(nearbyPeds[i], copdialogue[rannum(0,3)]);
                        // Set before the chance roll, so a cop that loses the roll still leaves
                        // the COP group; the return then skips all remaining peds this tick.
                        nearbyPeds[i].RelationshipGroup = surrender;
                        if(rannum(0,100) > chance){
                            return;
                        }
                        nearbyPeds[i].BlockPermanentEvents = true;
                        nearbyPeds[i].Task.ClearAllImmediately();
                        nearbyPeds[i].Task.TurnTo(Game.Player.Character);
                        // Pauses this script so the cop can turn before the weapon steps.
                        Script.Wait(1000);
                        if(dropgun == 1){
                            // Equips the best weapon so that Drop throws that one.
                            nearbyPeds[i].Weapons.Select(nearbyPeds[i].Weapons.BestWeapon.Hash,true);
                            Script.Wait(500);
                            nearbyPeds[i].Weapons.Drop();
                            Script.Wait(100);
                        }
                        // 0 cowers, 1 raises hands, 2 flees.
                        int action = rannum(0,2);
                        if(action == 0){
                            nearbyPeds[i].Task.Cower(surrenderDuration);
                        }
                        else if(action == 1){
                            nearbyPeds[i].Task.HandsUp(surrenderDuration);
                        }
                        else{
                            nearbyPeds[i].Task.FleeFrom(Game.Player.Character);
                        }
                        // Keeps the chosen task running after the ped is released.
                        nearbyPeds[i].AlwaysKeepTask = true;
                        nearbyPeds[i].MarkAsNoLongerNeeded();
                        
                    }
                }
            }
        }
        public void PlayDialogue(Ped ped, String dialogue){
            Function.Call(Hash.SET_AUDIO_FLAG, "IsDirectorModeActive" , 1);
            Function.Call(Hash._PLAY_AMBIENT_SPEECH1, ped , dialogue , "SPEECH_PARAMS_FORCE");
            Function.Call(Hash.SET_AUDIO_FLAG, "IsDirectorModeActive" , 0);

        }
        private Random random = new Random();
        /// <summary>
        /// Both bounds are inclusive: rannum(0,2) calls Next(0,3) and returns 0, 1 or 2.
        /// </summary>
        public int rannum(int min,int max){
            return random.Next(min,max+1);
        }
    }
}
