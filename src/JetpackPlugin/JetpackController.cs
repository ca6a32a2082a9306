using System;
using HarmonyLib;
using UnityEngine;

namespace Jetpack
{
    /// <summary>
    /// Per-player flight behaviour. Instantiated on every client for every player; the owner
    /// drives it:
    ///  - pressing Jump in the air starts the jet; while Jump is held the player climbs towards
    ///    MaxUpSpeed and the horizontal speed follows the move direction;
    ///  - with JetMode on, holding Run as well flies along the look direction at JetSpeed;
    ///  - in the air without the jet, pressing Run (or still holding Run as the jet stops)
    ///    opens the glider, which stays out while Run is held;
    ///  - landing, swimming, releasing Run or thrusting again closes the glider;
    ///  - running out of stamina stops the jet.
    /// The flames tilt into the full jet in jet mode. Non-owner clients show the visuals only,
    /// driven by the ZDO flags.
    /// </summary>
    public class JetpackController : MonoBehaviour
    {
        private Player _player;
        private Rigidbody _body;
        private ZNetView _nview;
        private JetpackEffects _fx;
        private GliderVisual _glider;
        private Transform _visual;
        private Vector3 _visualBasePos;

        private bool _thrusting;        // ZDO-synced: the jet is on
        private bool _jetMode;          // ZDO-synced: this flight is boosted
        private bool _gliding;          // ZDO-synced: the glider is out
        private bool _publishedThrust;
        private bool _publishedJet;
        private bool _publishedGlide;

        /// <summary>The local player's controller.</summary>
        internal static JetpackController Local;

        // What this client shows: the owner's own state, or the ZDO flags for remote players.
        private bool _showJet;
        private bool _showGlide;

        // Current flame tilt, eased towards the config angle or 0
        // so neither enabling the toggle mid-flight nor flying without it ever snaps.
        private float _tilt;
        private bool _tiltApplied;

        // Rotate around roughly the shell's horizontal axis, so the thruster ends up at the back.
        private static readonly Vector3 TiltPivot = new Vector3(0f, 1.1f, 0f);

        private static readonly int ThrustZdoKey = "lanmevan.jetpack.thrust".GetStableHashCode();
        private static readonly int JetZdoKey = "lanmevan.jetpack.jet".GetStableHashCode();
        private static readonly int GlideZdoKey = "lanmevan.jetpack.glide".GetStableHashCode();
        private const float TiltSpeed = 150f;   // deg/s towards the target

        /// <summary>Look pitch, in degrees, still counted as level flight in jet mode.</summary>
        private const float PitchDeadZone = 15f;
        private const float MaxJetPitch = 40f;

        private static Func<Player, bool> _takeInput;

        private void Awake()
        {
            _player = GetComponent<Player>();
            _body = GetComponent<Rigidbody>();
            _nview = GetComponent<ZNetView>();
            _visual = transform.Find("Visual");
            if (_visual != null) _visualBasePos = _visual.localPosition;

            if (_takeInput == null)
                _takeInput = AccessTools.MethodDelegate<Func<Player, bool>>(AccessTools.Method(typeof(Player), "TakeInput"));
        }

        private void OnDestroy()
        {
            if (Local == this) Local = null;
            if (_fx != null) Destroy(_fx.gameObject);
            if (_glider != null) Destroy(_glider.gameObject);
        }

        private void Update()
        {
            if (_nview == null || !_nview.IsValid()) return;

            bool local = _player == Player.m_localPlayer;
            if (local)
            {
                Local = this;
                UpdateLocalInput();
            }

            // Everyone shows what the synced flags say; the owner shows what it decided.
            var zdo = _nview.GetZDO();
            // The owner uses its local fields directly; the ZDO copy is written only through
            // PublishFlags.
            bool thrust = local ? _thrusting : zdo.GetBool(ThrustZdoKey);
            _showJet = thrust && (local ? _jetMode : zdo.GetBool(JetZdoKey));

            // Effects and glider objects are created on first use and then kept for the player's
            // lifetime; only their flags change afterwards.
            if (thrust && _fx == null) _fx = JetpackEffects.Create(_player);
            if (_fx != null) _fx.Thrusting = thrust;

            _showGlide = local ? _gliding : zdo.GetBool(GlideZdoKey);
            if (_showGlide && _glider == null) _glider = GliderVisual.Create(_player);
            if (_glider != null) _glider.Open = _showGlide;
        }

        private void LateUpdate()
        {
            // Ease the tilt towards the configured angle while the jet shows, back upright
            // otherwise; while tilted, rotate the visual around the pivot so the thruster
            // ends up at the back.
            float angle = JetpackPlugin.JetTiltAngle.Value;
            _tilt = Mathf.MoveTowards(_tilt, _showJet ? angle : 0f, TiltSpeed * Time.deltaTime);

            // Keeps writing the transform for one more frame after the tilt reaches 0 so the
            // visual is left exactly upright, then leaves it alone.
            if (_visual != null && (_tilt > 0f || _tiltApplied))
            {
                var rot = Quaternion.Euler(_tilt, 0f, 0f);
                _visual.localRotation = rot;
                // Rotating about TiltPivot instead of the origin: offset = pivot - rot * pivot,
                // which keeps the point 1.1 m up fixed.
                _visual.localPosition = _visualBasePos + TiltPivot - rot * TiltPivot;
                _tiltApplied = _tilt > 0f;
            }

            if (_fx != null)
            {
                _fx.TiltDegrees = _tilt;
                // Below 1° of configured tilt the blend can't be taken from the tilt ratio, so it
                // switches straight on the jet state.
                _fx.JetBlend = angle > 1f ? _tilt / angle : (_showJet ? 1f : 0f);
                _fx.Tick();
            }

            if (_glider != null) _glider.Tick();
        }

        /// <summary>Owner only: safety checks, then the hover / jet / glide decision and its ZDO mirror.</summary>
        private void UpdateLocalInput()
        {
            // When flying is not allowed, every input reads false, which stops the jet and closes
            // the glider.
            bool canFly = JetpackPlugin.Enabled.Value && CanFly() && _takeInput(_player);
            bool jumpHeld = canFly && (ZInput.GetButton("Jump") || ZInput.GetButton("JoyJump"));
            bool jumpDown = canFly && (ZInput.GetButtonDown("Jump") || ZInput.GetButtonDown("JoyJump"));
            bool runHeld = canFly && (ZInput.GetButton("Run") || ZInput.GetButton("JoyRun"));
            bool runDown = canFly && (ZInput.GetButtonDown("Run") || ZInput.GetButtonDown("JoyRun"));
            // Captured before thrust changes so that letting go of Jump while holding Run passes
            // straight into gliding.
            bool wasThrusting = _thrusting;   // before this frame's updates - the Run/Jump rule below.

            if (!jumpHeld)
            {
                // Releasing Jump ends the hover.
                _thrusting = false;
            }
            else if (jumpDown && !_player.IsOnGround())
            {
                // A fresh push while airborne starts the jet.
                _thrusting = true;
            }

            // Glider: open on a Run press in the air, or with Run still held as the jet stops.
            if (!_thrusting && !_player.IsOnGround() && JetpackPlugin.GliderEnabled.Value &&
                (runDown || (wasThrusting && runHeld)))
            {
                _gliding = true;
            }

            // Ride it out; landing, swimming or no Run any more shuts the wings.
            if (_gliding && (!runHeld || _thrusting || _player.IsOnGround() || _player.IsSwimming())) _gliding = false;

            // Boosted only while the jet is on, Run is held and the toggle is on.
            _jetMode = _thrusting && runHeld && JetpackPlugin.JetModeEnabled.Value;

            PublishFlags();
        }

        /// <summary>Whether the player is in a state that allows flying.</summary>
        private bool CanFly()
        {
            return !_player.IsDead() && !_player.IsAttached() && !_player.IsRiding() &&
                   !_player.InIntro() && !_player.IsTeleporting() && !_player.IsDebugFlying();
        }

        /// <summary>Owner only: write changed flags into the ZDO so other clients see them.</summary>
        private void PublishFlags()
        {
            // Only the owner writes; the published fields remember the last value written so the
            // ZDO is touched only on a change.
            if (!_nview.IsOwner()) return;
            if (_publishedThrust != _thrusting) { _nview.GetZDO().Set(ThrustZdoKey, _thrusting); _publishedThrust = _thrusting; }
            if (_publishedJet != _jetMode) { _nview.GetZDO().Set(JetZdoKey, _jetMode); _publishedJet = _jetMode; }
            if (_publishedGlide != _gliding) { _nview.GetZDO().Set(GlideZdoKey, _gliding); _publishedGlide = _gliding; }
        }

        /* ------------------------------------------------------------------ *
         * Flight (owner only): direct velocity control while thrusting
         * ------------------------------------------------------------------ */

        internal void ApplyFlight(float dt)
        {
            if (_body == null) return;

            // Gliding takes priority and costs no stamina.
            if (_gliding)
            {
                ApplyGlide(dt);
                return;
            }

            if (!_thrusting) return;

            float cost = JetpackPlugin.StaminaPerSecond.Value * dt;
            // A zero or negative cost setting makes flight free and skips the stamina check.
            if (cost > 0f)
            {
                if (!_player.HaveStamina(cost))
                {
                    // Out of stamina, the jet stops this step and the stop is published at once,
                    // rather than waiting for the next Update.
                    _thrusting = false;
                    _jetMode = false;
                    PublishFlags();
                    return;
                }
                _player.UseStamina(cost);
            }

            if (_jetMode)
                ApplyJetFlight(dt);
            else
                ApplyHover(dt);
        }

        /// <summary>Hover: climb towards MaxUpSpeed while the horizontal velocity is steered towards the move direction.</summary>
        private void ApplyHover(float dt)
        {
            var vel = _body.linearVelocity;

            // Vertical.
            float up = JetpackPlugin.UpAcceleration.Value;
            // Falling gets 1.6x the climb acceleration, so a fall is caught faster than the player
            // climbs.
            if (vel.y < 0f) up *= 1.6f;     // Brake the descent before climbing again.
            vel.y = Mathf.MoveTowards(vel.y, JetpackPlugin.MaxUpSpeed.Value, up * dt);

            // Horizontal: steer whatever horizontal velocity you already have towards the stick.
            var dir = _player.GetMoveDir();
            dir.y = 0f;
            var hor = new Vector3(vel.x, 0f, vel.z);
            float accel = JetpackPlugin.HorizontalAcceleration.Value;
            Vector3 want;
            if (dir.sqrMagnitude > 0.01f)
            {
                want = Vector3.ClampMagnitude(dir, 1f) * JetpackPlugin.HorizontalSpeed.Value;
            }
            else
            {
                // No stick input: slow down gently.
                want = Vector3.zero;
                // With no input, the horizontal speed decays at 35% of the steering rate, so the
                // player drifts to a stop.
                accel *= 0.35f;
            }
            hor = Vector3.MoveTowards(hor, want, accel * dt);

            vel.x = hor.x;
            vel.z = hor.z;
            _body.linearVelocity = vel;
        }

        /// <summary>Gliding: a slow, steady descent with headway along the move direction, or along the facing without stick input.</summary>
        private void ApplyGlide(float dt)
        {
            var vel = _body.linearVelocity;

            float fall = JetpackPlugin.GliderFallSpeed.Value;
            // The descent is caught at 40 m/s² when falling faster than the glide rate, and eased
            // at 12 otherwise.
            vel.y = Mathf.MoveTowards(vel.y, -fall, (vel.y < -fall ? 40f : 12f) * dt);

            var dir = _player.GetMoveDir();
            dir.y = 0f;
            if (dir.sqrMagnitude < 0.01f) dir = Vector3.ProjectOnPlane(_player.transform.forward, Vector3.up);

            var hor = Vector3.MoveTowards(new Vector3(vel.x, 0f, vel.z), dir.normalized * JetpackPlugin.GliderSpeed.Value,
                JetpackPlugin.GliderAcceleration.Value * dt);
            vel.x = hor.x;
            vel.z = hor.z;

            // Cancel this step's gravity; the descent is held at -GliderFallSpeed by the profile above.
            if (_body.useGravity) vel -= Physics.gravity * dt;
            _body.linearVelocity = vel;

            // Ease the player into the flight direction.
            if (hor.sqrMagnitude > 1f)
                _player.transform.rotation = Quaternion.RotateTowards(_player.transform.rotation, Quaternion.LookRotation(hor), 360f * dt);
        }

        /// <summary>Jet mode: fly along the look direction - up or down, past a dead zone - at JetSpeed, the body turned to face it.</summary>
        private void ApplyJetFlight(float dt)
        {
            var look = _player.GetLookDir();

            var forward = new Vector3(look.x, 0f, look.z);
            // Looking straight up or down leaves no horizontal heading, so the body's facing is
            // used instead.
            if (forward.sqrMagnitude < 0.0001f) forward = _player.transform.forward;
            forward.Normalize();

            // Climb/dive angle from the look pitch, with a dead zone around level.
            float angle = Mathf.Asin(Mathf.Clamp(look.y, -1f, 1f)) * Mathf.Rad2Deg;
            // The pitch dead zone is subtracted rather than clipped, so flight angle rises
            // smoothly from 0: looking up 30° gives a 15° climb, and the result is capped at ±40°.
            angle = Mathf.Sign(angle) * Mathf.Max(0f, Mathf.Abs(angle) - PitchDeadZone);
            angle = Mathf.Clamp(angle, -MaxJetPitch, MaxJetPitch) * Mathf.Deg2Rad;
            var dir = forward * Mathf.Cos(angle) + Vector3.up * Mathf.Sin(angle);

            var vel = _body.linearVelocity;
            var want = dir * JetpackPlugin.JetSpeed.Value;
            vel = Vector3.MoveTowards(vel, want, JetpackPlugin.JetAcceleration.Value * dt);
            // Cancel this step's gravity.
            if (_body.useGravity) vel -= Physics.gravity * dt;
            _body.linearVelocity = vel;

            // The body turns into the flight.
            _player.transform.rotation = Quaternion.RotateTowards(_player.transform.rotation, Quaternion.LookRotation(forward), 540f * dt);
        }
    }
}
