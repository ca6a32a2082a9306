/*
 * Builds and drives the flame effects for one player. Two nozzle jets with sparks sit behind the
 * chest, along with a flickering nozzle light. A ground set of flames, blast, embers and light is
 * placed where a downward ray meets the surface. Create parents a new object to the player and
 * runs Build, which finds a chest bone, picks one flame material shared by all instances, and
 * spawns every particle system idle. Each Tick reads Thrusting, TiltDegrees and JetBlend to ramp
 * an intensity value, re-place the rig behind the chest, scale particle lifetime, speed and
 * emission, and update the ground effects.
 */
using System.Linq;
using UnityEngine;
using UnityEngine.Rendering;

namespace Jetpack
{
    internal class JetpackEffects : MonoBehaviour
    {
        /// <summary>
        /// Read by Tick to switch emission on or off and to set the target of the intensity ramp.
        /// </summary>
        public bool Thrusting;
        /// <summary>
        /// Pitch in degrees applied about the rig's local X axis, so the nozzles lean with the
        /// body.
        /// </summary>
        public float TiltDegrees;
        /// <summary>
        /// At 0 the jets use their base settings; at 1 jet lifetime is ×1.8, jet speed ×1.6 and
        /// back emission ×1.5.
        /// </summary>
        public float JetBlend;

        /// <summary>
        /// Sideways offset of each nozzle from the rig centre, so the two jets sit 0.28 m apart.
        /// </summary>
        private const float NozzleSpacing = 0.14f;
        /// <summary>
        /// Distance the rig sits behind the chest anchor, measured along its tilted facing.
        /// </summary>
        private const float BackOffset = 0.28f;

        private static readonly Color FlameColor = new Color(1f, 0.55f, 0.18f);

        /// <summary>
        /// Shared by every instance: the material and its source system are chosen once and reused
        /// for all players' flames.
        /// </summary>
        private static Material _flameMaterial;
        private static ParticleSystem _flameSource;
        /// <summary>
        /// Set before the search starts, so the search runs at most once even when nothing is
        /// found.
        /// </summary>
        private static bool _materialSearched;
        /// <summary>
        /// Zero means the layer mask has not been built yet.
        /// </summary>
        private static int _groundMask;

        private Player _player;
        private Transform _chest;
        /// <summary>
        /// Ramped 0..1 value driving light strength; it lags behind Thrusting so lights fade rather
        /// than snap.
        /// </summary>
        private float _intensity;
        /// <summary>
        /// Per-instance offset into the Perlin noise so several players' lights do not flicker in
        /// step.
        /// </summary>
        private float _noiseSeed;

        /// <summary>
        /// Order matters: Tick treats the first two entries as the jets and adjusts only their
        /// lifetime and speed.
        /// </summary>
        private ParticleSystem[] _backSystems;
        private Light _nozzleLight;

        /// <summary>
        /// Parent for the ground effects; moved each frame to the ray hit point.
        /// </summary>
        private Transform _groundRoot;
        private ParticleSystem[] _groundSystems;
        private Light _groundLight;

        /// <summary>
        /// Parents the rig without keeping world position and builds it at once, so Tick can run
        /// right away; Tick then sets the world pose itself every frame.
        /// </summary>
        public static JetpackEffects Create(Player player)
        {
            GameObject go = new GameObject("JetpackFX");
            go.transform.SetParent(player.transform, false);
            JetpackEffects effects = go.AddComponent<JetpackEffects>();
            effects.Build(player);
            return effects;
        }

        private void Build(Player player)
        {
            _player = player;
            _noiseSeed = Random.value * 100f;
            _chest = FindChest(player);
            // Must run before any NewSystem call, which assigns _flameMaterial and copies the
            // texture sheet from _flameSource.
            EnsureMaterial();
            if (_groundMask == 0)
            {
                _groundMask = LayerMask.GetMask("Default", "static_solid", "Default_small", "piece", "terrain", "vehicle");
            }

            // Aims each nozzle's local +Z, the axis a cone shape emits along, down and about 12
            // degrees toward the back.
            Quaternion nozzleRot = Quaternion.LookRotation(new Vector3(0f, -1f, -0.22f));
            _backSystems = new[]
            {
                MakeJet("JetL", new Vector3(-NozzleSpacing, 0f, 0f), nozzleRot),
                MakeJet("JetR", new Vector3(NozzleSpacing, 0f, 0f), nozzleRot),
                MakeSparks("SparksL", new Vector3(-NozzleSpacing, 0f, 0f), nozzleRot),
                MakeSparks("SparksR", new Vector3(NozzleSpacing, 0f, 0f), nozzleRot)
            };
            // Placed 0.35 m below and 0.1 m behind the rig centre, with a 5 m range.
            _nozzleLight = MakeLight("NozzleLight", transform, new Vector3(0f, -0.35f, -0.1f), 5f);

            // Ground effects hang under their own child so they can be moved to the hit point
            // independently of the nozzles.
            _groundRoot = new GameObject("JetpackGroundFX").transform;
            _groundRoot.SetParent(transform, false);
            _groundSystems = new[] { MakeGroundFlames(), MakeGroundBlast(), MakeEmbers() };
            // Sits 1.2 m out along the surface normal once the root is aligned to the ground.
            _groundLight = MakeLight("GroundLight", _groundRoot, new Vector3(0f, 0f, 1.2f), 8f);
        }

        /// <summary>
        /// Advances by Time.deltaTime, so its ramps are scaled for one call per frame.
        /// </summary>
        public void Tick()
        {
            // Does nothing once the player object is gone or before Build has assigned it.
            if (_player == null)
            {
                return;
            }

            float dt = Time.deltaTime;
            // Rises at 8 per second and falls at 3 per second: full intensity 0.125 s after thrust
            // starts, and a fade-out of about 0.33 s.
            _intensity = Mathf.MoveTowards(_intensity, Thrusting ? 1f : 0f, dt * (Thrusting ? 8f : 3f));
            // Fast-moving Perlin sample, roughly 0..1, shared by the nozzle and ground lights this
            // frame.
            float flicker = Mathf.PerlinNoise(Time.time * 14f, _noiseSeed);

            Transform playerTransform = _player.transform;
            // Without a chest bone the anchor is 1.3 m above the player origin.
            Vector3 anchor = _chest != null ? _chest.position : playerTransform.position + Vector3.up * 1.3f;
            // Flattening the facing keeps the rig upright whatever the player's pitch.
            Vector3 forward = Vector3.ProjectOnPlane(playerTransform.forward, Vector3.up).normalized;
            // normalized yields a zero vector when the projection is tiny, so world forward is
            // used instead.
            if (forward.sqrMagnitude < 0.01f)
            {
                forward = Vector3.forward;
            }

            Quaternion rotation = Quaternion.LookRotation(forward) * Quaternion.Euler(TiltDegrees, 0f, 0f);
            // Places the rig BackOffset behind the anchor along the tilted forward axis, e.g. 0.28
            // m straight back at zero tilt.
            transform.SetPositionAndRotation(anchor - rotation * Vector3.forward * BackOffset, rotation);

            // Only indices 0 and 1, the two jets; the sparks keep their base lifetime and speed.
            for (int i = 0; i < 2; i++)
            {
                ParticleSystem.MainModule main = _backSystems[i].main;
                main.startLifetimeMultiplier = 1f + 0.8f * JetBlend;
                main.startSpeedMultiplier = 1f + 0.6f * JetBlend;
            }
            // Applies to all four back systems, jets and sparks alike.
            SetEmitting(_backSystems, Thrusting, 1f + 0.5f * JetBlend);

            // At full intensity the nozzle light moves between about 2.2 and 3.8 as flicker
            // changes.
            _nozzleLight.enabled = _intensity > 0.01f;
            _nozzleLight.intensity = _intensity * (2.2f + flicker * 1.6f);

            UpdateGround(forward, flicker);
        }

        private void UpdateGround(Vector3 forward, float flicker)
        {
            // Clamped to at least 1 m so the division below never hits zero or turns negative.
            float maxDistance = Mathf.Max(1f, JetpackPlugin.GroundGlowDistance.Value);
            RaycastHit hit;
            // The ray is skipped while intensity is near zero, so ground effects stop shortly
            // after thrust ends; it starts at the rig rather than the feet and ignores triggers.
            if (_intensity > 0.01f &&
                Physics.Raycast(transform.position, Vector3.down, out hit, maxDistance, _groundMask, QueryTriggerInteraction.Ignore))
            {
                // At the default 18 m, a hit 9 m below gives closeness 0.5 and strength 0.25:
                // ground emission at a quarter rate, light intensity 2.625 times the ramp before
                // flicker, and a range of 8.5 m.
                float closeness = 1f - hit.distance / maxDistance;
                // Squaring makes the effects fall off fast with height; emission needs strength
                // above 0.01, a hit within 90 percent of maxDistance, while the light stays on up
                // to the full distance.
                float strength = closeness * closeness;
                // Lifted 5 cm off the surface; the root's +Z faces along the normal so the cones
                // spray away from the ground, with forward as the up hint.
                _groundRoot.SetPositionAndRotation(hit.point + hit.normal * 0.05f, Quaternion.LookRotation(hit.normal, forward));
                SetEmitting(_groundSystems, Thrusting, strength);
                _groundLight.enabled = true;
                _groundLight.intensity = _intensity * (1.5f + 4.5f * strength) * (0.75f + flicker * 0.5f);
                _groundLight.range = 5f + 7f * closeness;
                return;
            }

            // No hit or no intensity: emission stops, but live particles still finish their
            // lifetime.
            SetEmitting(_groundSystems, false, 0f);
            _groundLight.enabled = false;
        }

        /// <summary>
        /// Rescales each system from its BaseRate, so the multiplier never compounds across frames;
        /// a scale at or below 0.01 counts as off. Disabling emission leaves the system playing, so
        /// existing particles play out instead of vanishing.
        /// </summary>
        private static void SetEmitting(ParticleSystem[] systems, bool on, float rateScale)
        {
            foreach (ParticleSystem system in systems)
            {
                ParticleSystem.EmissionModule emission = system.emission;
                emission.enabled = on && rateScale > 0.01f;
                emission.rateOverTimeMultiplier = system.GetComponent<BaseRate>().Rate * rateScale;
                // Play is needed the first time because NewSystem left every system stopped.
                if (emission.enabled && !system.isPlaying)
                {
                    system.Play();
                }
            }
        }

        /// <summary>
        /// Main nozzle flame: a narrow fast cone whose particles grow to 1.6 times start size as
        /// they age and fade from near-white through orange to transparent.
        /// </summary>
        private ParticleSystem MakeJet(string name, Vector3 localPos, Quaternion localRot)
        {
            ParticleSystem system = NewSystem(name, transform, localPos, localRot, 140f);
            ParticleSystem.MainModule main = system.main;
            main.startLifetime = new ParticleSystem.MinMaxCurve(0.18f, 0.32f);
            main.startSpeed = new ParticleSystem.MinMaxCurve(7f, 11f);
            main.startSize = new ParticleSystem.MinMaxCurve(0.22f, 0.4f);
            main.startRotation = new ParticleSystem.MinMaxCurve(0f, Mathf.PI * 2f);
            main.maxParticles = 200;

            ParticleSystem.ShapeModule shape = system.shape;
            shape.shapeType = ParticleSystemShapeType.Cone;
            shape.angle = 7f;
            shape.radius = 0.04f;

            ParticleSystem.ColorOverLifetimeModule colorOverLifetime = system.colorOverLifetime;
            colorOverLifetime.enabled = true;
            colorOverLifetime.color = Gradient3(new Color(1f, 0.95f, 0.75f), new Color(1f, 0.5f, 0.1f), new Color(0.5f, 0.12f, 0.04f), 1f, 0.85f, 0f);

            ParticleSystem.SizeOverLifetimeModule sizeOverLifetime = system.sizeOverLifetime;
            sizeOverLifetime.enabled = true;
            sizeOverLifetime.size = new ParticleSystem.MinMaxCurve(1f, new AnimationCurve(
                new Keyframe(0f, 0.5f), new Keyframe(0.35f, 1.1f), new Keyframe(1f, 1.6f)));
            return system;
        }

        /// <summary>
        /// Sparks: small streaks pulled down at 0.6 of normal gravity, emitted from a wider cone
        /// than the jets.
        /// </summary>
        private ParticleSystem MakeSparks(string name, Vector3 localPos, Quaternion localRot)
        {
            ParticleSystem system = NewSystem(name, transform, localPos, localRot, 35f);
            ParticleSystem.MainModule main = system.main;
            main.startLifetime = new ParticleSystem.MinMaxCurve(0.25f, 0.6f);
            main.startSpeed = new ParticleSystem.MinMaxCurve(9f, 16f);
            main.startSize = new ParticleSystem.MinMaxCurve(0.03f, 0.07f);
            main.startColor = new ParticleSystem.MinMaxGradient(new Color(1f, 0.85f, 0.4f), new Color(1f, 0.45f, 0.1f));
            main.gravityModifier = 0.6f;
            main.maxParticles = 120;

            ParticleSystem.ShapeModule shape = system.shape;
            shape.shapeType = ParticleSystemShapeType.Cone;
            shape.angle = 14f;
            shape.radius = 0.03f;

            ParticleSystem.ColorOverLifetimeModule colorOverLifetime = system.colorOverLifetime;
            colorOverLifetime.enabled = true;
            colorOverLifetime.color = Gradient3(Color.white, new Color(1f, 0.6f, 0.2f), new Color(1f, 0.3f, 0.05f), 1f, 1f, 0f);

            ParticleSystemRenderer renderer = system.GetComponent<ParticleSystemRenderer>();
            // Stretch mode draws each spark elongated along its velocity.
            renderer.renderMode = ParticleSystemRenderMode.Stretch;
            renderer.velocityScale = 0.04f;
            renderer.lengthScale = 2f;
            // Sparks hold a single frame of any copied flame sheet instead of animating it.
            DisableSheet(system);
            return system;
        }

        /// <summary>
        /// Ground flames: a wide 1.1 m radius source whose particles drift upward through negative
        /// gravity and shrink to 0.2 of start size by the end.
        /// </summary>
        private ParticleSystem MakeGroundFlames()
        {
            ParticleSystem system = NewSystem("GroundFlames", _groundRoot, Vector3.zero, Quaternion.identity, 70f);
            ParticleSystem.MainModule main = system.main;
            main.startLifetime = new ParticleSystem.MinMaxCurve(0.35f, 0.75f);
            main.startSpeed = new ParticleSystem.MinMaxCurve(1.2f, 3.2f);
            main.startSize = new ParticleSystem.MinMaxCurve(0.45f, 1.1f);
            main.startRotation = new ParticleSystem.MinMaxCurve(0f, Mathf.PI * 2f);
            main.gravityModifier = -0.15f;
            main.maxParticles = 250;

            ParticleSystem.ShapeModule shape = system.shape;
            shape.shapeType = ParticleSystemShapeType.Cone;
            shape.angle = 20f;
            shape.radius = 1.1f;

            ParticleSystem.ColorOverLifetimeModule colorOverLifetime = system.colorOverLifetime;
            colorOverLifetime.enabled = true;
            colorOverLifetime.color = Gradient3(new Color(1f, 0.85f, 0.5f), new Color(1f, 0.45f, 0.08f), new Color(0.35f, 0.08f, 0.03f), 0.9f, 0.7f, 0f);

            ParticleSystem.SizeOverLifetimeModule sizeOverLifetime = system.sizeOverLifetime;
            sizeOverLifetime.enabled = true;
            sizeOverLifetime.size = new ParticleSystem.MinMaxCurve(1f, new AnimationCurve(
                new Keyframe(0f, 0.6f), new Keyframe(0.3f, 1f), new Keyframe(1f, 0.2f)));
            return system;
        }

        /// <summary>
        /// Ground blast: an 82 degree cone, so particles fan out almost flat along the surface,
        /// fast and short-lived.
        /// </summary>
        private ParticleSystem MakeGroundBlast()
        {
            ParticleSystem system = NewSystem("GroundBlast", _groundRoot, Vector3.zero, Quaternion.identity, 55f);
            ParticleSystem.MainModule main = system.main;
            main.startLifetime = new ParticleSystem.MinMaxCurve(0.25f, 0.45f);
            main.startSpeed = new ParticleSystem.MinMaxCurve(3.5f, 7f);
            main.startSize = new ParticleSystem.MinMaxCurve(0.35f, 0.7f);
            main.startRotation = new ParticleSystem.MinMaxCurve(0f, Mathf.PI * 2f);
            main.maxParticles = 200;

            ParticleSystem.ShapeModule shape = system.shape;
            shape.shapeType = ParticleSystemShapeType.Cone;
            shape.angle = 82f;
            shape.radius = 0.3f;

            ParticleSystem.ColorOverLifetimeModule colorOverLifetime = system.colorOverLifetime;
            colorOverLifetime.enabled = true;
            colorOverLifetime.color = Gradient3(new Color(1f, 0.9f, 0.6f), new Color(1f, 0.5f, 0.1f), new Color(0.4f, 0.1f, 0.03f), 0.85f, 0.6f, 0f);
            return system;
        }

        /// <summary>
        /// Embers: tiny long-lived points that rise slightly and wander under noise.
        /// </summary>
        private ParticleSystem MakeEmbers()
        {
            ParticleSystem system = NewSystem("GroundEmbers", _groundRoot, Vector3.zero, Quaternion.identity, 25f);
            ParticleSystem.MainModule main = system.main;
            main.startLifetime = new ParticleSystem.MinMaxCurve(0.8f, 1.6f);
            main.startSpeed = new ParticleSystem.MinMaxCurve(1.5f, 4f);
            main.startSize = new ParticleSystem.MinMaxCurve(0.03f, 0.08f);
            main.startColor = new ParticleSystem.MinMaxGradient(new Color(1f, 0.75f, 0.3f), new Color(1f, 0.4f, 0.05f));
            main.gravityModifier = -0.05f;
            main.maxParticles = 150;

            ParticleSystem.ShapeModule shape = system.shape;
            shape.shapeType = ParticleSystemShapeType.Cone;
            shape.angle = 35f;
            shape.radius = 1.4f;

            ParticleSystem.NoiseModule noise = system.noise;
            noise.enabled = true;
            noise.strength = 0.8f;
            noise.frequency = 0.6f;

            ParticleSystem.ColorOverLifetimeModule colorOverLifetime = system.colorOverLifetime;
            colorOverLifetime.enabled = true;
            colorOverLifetime.color = Gradient3(Color.white, new Color(1f, 0.5f, 0.1f), new Color(0.6f, 0.15f, 0.05f), 1f, 0.9f, 0f);
            DisableSheet(system);
            return system;
        }

        /// <summary>
        /// Shared setup for every system; each one ends up stopped with emission disabled and
        /// playOnAwake off, so nothing spawns until SetEmitting enables emission and calls Play.
        /// </summary>
        private ParticleSystem NewSystem(string name, Transform parent, Vector3 localPos, Quaternion localRot, float rate)
        {
            GameObject go = new GameObject(name);
            go.transform.SetParent(parent, false);
            go.transform.localPosition = localPos;
            go.transform.localRotation = localRot;

            ParticleSystem system = go.AddComponent<ParticleSystem>();
            // Stopped and cleared immediately so no particles appear before configuration.
            system.Stop(true, ParticleSystemStopBehavior.StopEmittingAndClear);
            // The base rate is stored beside the system for SetEmitting to scale from.
            go.AddComponent<BaseRate>().Rate = rate;

            ParticleSystem.MainModule main = system.main;
            main.loop = true;
            main.playOnAwake = false;
            // World space leaves emitted particles behind as the player moves, forming a trail;
            // hierarchy scaling lets parent scale resize the effect.
            main.simulationSpace = ParticleSystemSimulationSpace.World;
            main.scalingMode = ParticleSystemScalingMode.Hierarchy;

            ParticleSystem.EmissionModule emission = system.emission;
            emission.enabled = false;
            emission.rateOverTime = rate;

            ParticleSystemRenderer renderer = go.GetComponent<ParticleSystemRenderer>();
            // Every system shares the one material chosen by EnsureMaterial.
            renderer.sharedMaterial = _flameMaterial;
            renderer.renderMode = ParticleSystemRenderMode.Billboard;
            renderer.shadowCastingMode = ShadowCastingMode.Off;
            renderer.receiveShadows = false;

            // Runs before each Make method's own setup, so DisableSheet in sparks and embers sees
            // the copied sheet.
            CopyTextureSheet(system);
            return system;
        }

        /// <summary>
        /// Lights start disabled at zero intensity and cast no shadows; Tick and UpdateGround
        /// switch them on.
        /// </summary>
        private static Light MakeLight(string name, Transform parent, Vector3 localPos, float range)
        {
            GameObject go = new GameObject(name);
            go.transform.SetParent(parent, false);
            go.transform.localPosition = localPos;
            Light light = go.AddComponent<Light>();
            light.type = LightType.Point;
            light.color = FlameColor;
            light.range = range;
            light.intensity = 0f;
            light.shadows = LightShadows.None;
            light.enabled = false;
            return light;
        }

        /// <summary>
        /// Three-stop gradient with colours at 0, 0.4 and 1 of lifetime and alpha at 0, 0.5 and 1;
        /// every caller ends at alpha 0 so particles fade out.
        /// </summary>
        private static ParticleSystem.MinMaxGradient Gradient3(Color a, Color b, Color c, float alphaA, float alphaB, float alphaC)
        {
            Gradient gradient = new Gradient();
            gradient.SetKeys(
                new[] { new GradientColorKey(a, 0f), new GradientColorKey(b, 0.4f), new GradientColorKey(c, 1f) },
                new[] { new GradientAlphaKey(alphaA, 0f), new GradientAlphaKey(alphaB, 0.5f), new GradientAlphaKey(alphaC, 1f) });
            return new ParticleSystem.MinMaxGradient(gradient);
        }

        /// <summary>
        /// Prefers the humanoid Chest bone, then Spine; otherwise searches all children, inactive
        /// included, for Spine2, Spine1, then Spine by exact name. Returns null when nothing
        /// matches.
        /// </summary>
        private static Transform FindChest(Player player)
        {
            Animator animator = player.GetComponentInChildren<Animator>();
            if (animator != null && animator.isHuman)
            {
                Transform bone = animator.GetBoneTransform(HumanBodyBones.Chest) ?? animator.GetBoneTransform(HumanBodyBones.Spine);
                if (bone != null)
                {
                    return bone;
                }
            }

            string[] boneNames = { "Spine2", "Spine1", "Spine" };
            foreach (string boneName in boneNames)
            {
                Transform found = player.GetComponentsInChildren<Transform>(true).FirstOrDefault(x => x.name == boneName);
                if (found != null)
                {
                    return found;
                }
            }
            return null;
        }

        /// <summary>
        /// Scans particle renderers of known fire prefabs, looked up first in the scene prefab
        /// registry and then in the item database, and scores each by its renderer and material
        /// names.
        /// </summary>
        private static void EnsureMaterial()
        {
            if (_materialSearched)
            {
                return;
            }
            _materialSearched = true;

            string[] prefabNames = { "fire_pit", "bonfire", "piece_brazierfloor01", "piece_groundtorch_wood", "Torch" };
            ParticleSystemRenderer best = null;
            int bestScore = 0;

            foreach (string prefabName in prefabNames)
            {
                GameObject prefab = ZNetScene.instance ? ZNetScene.instance.GetPrefab(prefabName) : null;
                if (prefab == null && ObjectDB.instance)
                {
                    prefab = ObjectDB.instance.GetItemPrefab(prefabName);
                }
                if (prefab == null)
                {
                    continue;
                }

                foreach (ParticleSystemRenderer renderer in prefab.GetComponentsInChildren<ParticleSystemRenderer>(true))
                {
                    if (renderer.sharedMaterial == null)
                    {
                        continue;
                    }

                    string key = (renderer.name + " " + renderer.sharedMaterial.name).ToLowerInvariant();
                    JetpackPlugin.Log.LogDebug("Fire candidate: " + prefabName + "/" + renderer.name +
                                               " mat=" + renderer.sharedMaterial.name +
                                               " shader=" + renderer.sharedMaterial.shader.name);

                    // Base 1, +2 for fire, +4 for flame, −4 for smoke, spark, ember or distort; a
                    // renderer named fire with material flame_mat scores 7, while fire_smoke
                    // scores −1 and can never win because a score must beat the best so far, which
                    // starts at 0. Ties keep the first found.
                    int score = 1;
                    if (key.Contains("fire"))
                    {
                        score += 2;
                    }
                    if (key.Contains("flame"))
                    {
                        score += 4;
                    }
                    if (key.Contains("smoke") || key.Contains("spark") || key.Contains("ember") || key.Contains("distort"))
                    {
                        score -= 4;
                    }
                    if (score > bestScore)
                    {
                        bestScore = score;
                        best = renderer;
                    }
                }

                // Reaching 5 requires flame in the key; the search stops only after the current
                // prefab's renderers are all scored.
                if (bestScore >= 5)
                {
                    break;
                }
            }

            if (best != null)
            {
                _flameMaterial = best.sharedMaterial;
                // Kept so CopyTextureSheet can reuse its sheet animation.
                _flameSource = best.GetComponent<ParticleSystem>();
                JetpackPlugin.Log.LogInfo("Using flame material '" + _flameMaterial.name + "' (" +
                                          _flameMaterial.shader.name + ") from '" + best.name + "'.");
                return;
            }

            // Fallback: the first shader in the list that Shader.Find resolves, paired with a
            // generated soft dot texture.
            Shader shader = new[] { "Particles/Standard Unlit", "Legacy Shaders/Particles/Additive", "Sprites/Default" }
                .Select(shaderName => Shader.Find(shaderName))
                .FirstOrDefault(s => s != null);
            _flameMaterial = new Material(shader) { mainTexture = MakeSoftDot() };
            JetpackPlugin.Log.LogWarning("No vanilla flame material found, using fallback shader '" + shader?.name + "'.");
        }

        /// <summary>
        /// A 64×64 white texture whose alpha is (1 − d/32)² for distance d in pixels from (32,32):
        /// 1 at the centre, 0.25 at 16 px, and 0 at 32 px and beyond. Clamp wrap stops edge pixels
        /// repeating across the quad.
        /// </summary>
        private static Texture2D MakeSoftDot()
        {
            Texture2D texture = new Texture2D(64, 64, TextureFormat.RGBA32, false)
            {
                wrapMode = TextureWrapMode.Clamp
            };
            for (int y = 0; y < 64; y++)
            {
                for (int x = 0; x < 64; x++)
                {
                    float distance = Vector2.Distance(new Vector2(x, y), new Vector2(32f, 32f)) / 32f;
                    float alpha = Mathf.Clamp01(1f - distance);
                    texture.SetPixel(x, y, new Color(1f, 1f, 1f, alpha * alpha));
                }
            }
            texture.Apply();
            return texture;
        }

        /// <summary>
        /// Copies the chosen source's sheet animation, if enabled, so new systems step through the
        /// same frames: the sprite list in sprite mode, the tile grid otherwise, plus frame curve,
        /// start frame and cycle count. With the fallback material there is no source and nothing
        /// is copied.
        /// </summary>
        private static void CopyTextureSheet(ParticleSystem ps)
        {
            if (_flameSource == null)
            {
                return;
            }

            ParticleSystem.TextureSheetAnimationModule source = _flameSource.textureSheetAnimation;
            if (!source.enabled)
            {
                return;
            }

            ParticleSystem.TextureSheetAnimationModule target = ps.textureSheetAnimation;
            target.enabled = true;
            target.mode = source.mode;
            if (source.mode == ParticleSystemAnimationMode.Sprites)
            {
                for (int i = 0; i < source.spriteCount; i++)
                {
                    target.AddSprite(source.GetSprite(i));
                }
            }
            else
            {
                target.numTilesX = source.numTilesX;
                target.numTilesY = source.numTilesY;
                target.animation = source.animation;
                target.rowIndex = source.rowIndex;
            }
            target.frameOverTime = source.frameOverTime;
            target.startFrame = source.startFrame;
            target.cycleCount = source.cycleCount;
        }

        /// <summary>
        /// Freezes an enabled sheet on its start frame by setting frame over time to zero; a
        /// disabled sheet is left alone.
        /// </summary>
        private static void DisableSheet(ParticleSystem ps)
        {
            ParticleSystem.TextureSheetAnimationModule sheet = ps.textureSheetAnimation;
            if (sheet.enabled)
            {
                sheet.frameOverTime = new ParticleSystem.MinMaxCurve(0f);
                sheet.cycleCount = 1;
            }
        }
    }

    /// <summary>
    /// Holds a system's unscaled emission rate, set once in NewSystem.
    /// </summary>
    internal class BaseRate : MonoBehaviour
    {
        public float Rate;
    }
}
