/*
 * Loads as a BepInEx plugin: Awake binds every setting to the plugin's config file, grouped by
 * section, then applies all Harmony patches in this assembly, and OnDestroy removes them. The
 * settings are static fields, so other classes read them directly; JetpackEffects, for example,
 * reads GroundGlowDistance on every ground update.
 */
using BepInEx;
using BepInEx.Configuration;
using BepInEx.Logging;
using HarmonyLib;
using UnityEngine;

namespace Jetpack
{
    /// <summary>
    /// The attribute needs compile-time constants, hence the const fields below.
    /// </summary>
    [BepInPlugin(PluginGuid, PluginName, PluginVersion)]
    public class JetpackPlugin : BaseUnityPlugin
    {
        /// <summary>
        /// Also used as the Harmony id, so UnpatchSelf removes the patches added under it.
        /// </summary>
        public const string PluginGuid = "com.lanmevan.jetpack";
        public const string PluginName = "Jetpack";
        public const string PluginVersion = "1.3.1";

        /// <summary>
        /// Assigned first in Awake so later code, including the flame material search, can log.
        /// </summary>
        internal static ManualLogSource Log;

        internal static ConfigEntry<bool> Enabled;
        internal static ConfigEntry<float> MaxUpSpeed;
        internal static ConfigEntry<float> UpAcceleration;
        internal static ConfigEntry<float> HorizontalSpeed;
        internal static ConfigEntry<float> HorizontalAcceleration;
        internal static ConfigEntry<float> StaminaPerSecond;
        internal static ConfigEntry<bool> NoFallDamage;
        internal static ConfigEntry<bool> NoFireDamage;
        internal static ConfigEntry<float> GroundGlowDistance;

        internal static ConfigEntry<bool> JetModeEnabled;
        internal static ConfigEntry<float> JetSpeed;
        internal static ConfigEntry<float> JetAcceleration;
        internal static ConfigEntry<float> JetTiltAngle;

        internal static ConfigEntry<bool> GliderEnabled;
        internal static ConfigEntry<float> GliderFallSpeed;
        internal static ConfigEntry<float> GliderSpeed;
        internal static ConfigEntry<float> GliderAcceleration;

        private Harmony _harmony;

        private void Awake()
        {
            Log = Logger;
            // Bind returns the value stored in the config file if present and otherwise writes
            // this default, with the description alongside.
            Enabled = Config.Bind("General", "Enabled", true, "Turn the jetpack on or off.");
            MaxUpSpeed = Config.Bind("Flight", "MaxUpSpeed", 12f, "Maximum climb speed (m/s) while thrusting.");
            UpAcceleration = Config.Bind("Flight", "UpAcceleration", 35f, "How fast the climb speed builds up (m/s²).");
            HorizontalSpeed = Config.Bind("Flight", "HorizontalSpeed", 9f, "Top horizontal speed (m/s) while thrusting.");
            HorizontalAcceleration = Config.Bind("Flight", "HorizontalAcceleration", 12f, "Horizontal steering acceleration (m/s²) while thrusting.");
            StaminaPerSecond = Config.Bind("Flight", "StaminaPerSecond", 0f, "Stamina drained per second of thrust. 0 = free flight.");
            NoFallDamage = Config.Bind("Protection", "NoFallDamage", true, "Player never takes fall damage.");
            NoFireDamage = Config.Bind("Protection", "NoFireDamage", true, "Player never takes fire / burning / lava damage.");
            // JetpackEffects clamps this to at least 1 m.
            GroundGlowDistance = Config.Bind("Effects", "GroundGlowDistance", 18f,
                "Max height (m) above ground at which the flames light up and scorch the ground.");

            // Shares the key Enabled with the General and Glider sections, but the section names
            // keep the entries distinct.
            JetModeEnabled = Config.Bind("JetMode", "Enabled", true,
                "Hold Run (Shift) while thrusting to fly forward like a jet instead of climbing.");
            JetSpeed = Config.Bind("JetMode", "Speed", 28f, "Cruise speed (m/s) in jet mode.");
            JetAcceleration = Config.Bind("JetMode", "Acceleration", 22f, "How fast you reach cruise speed and turn (m/s²).");
            JetTiltAngle = Config.Bind("JetMode", "TiltAngle", 75f, "How far the body leans forward (degrees) in jet mode.");

            GliderEnabled = Config.Bind("Glider", "Enabled", true,
                "Press Run (Shift) in mid-air, or release jump while holding it, to open a paraglider.");
            GliderFallSpeed = Config.Bind("Glider", "FallSpeed", 2.5f, "Sink rate (m/s) under the glider.");
            GliderSpeed = Config.Bind("Glider", "Speed", 20f, "Forward glide speed (m/s).");
            GliderAcceleration = Config.Bind("Glider", "Acceleration", 10f, "How fast you reach glide speed and turn (m/s²).");

            _harmony = new Harmony(PluginGuid);
            // Runs after every Bind above, so all config entries exist before any patch takes
            // effect.
            _harmony.PatchAll(typeof(JetpackPlugin).Assembly);
            Log.LogInfo(PluginName + " " + PluginVersion + " loaded.");
        }

        private void OnDestroy()
        {
            // Null-conditional in case Awake stopped before the Harmony instance was created.
            _harmony?.UnpatchSelf();
        }
    }
}
