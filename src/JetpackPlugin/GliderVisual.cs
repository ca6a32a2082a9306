using System.Linq;
using UnityEngine;
using UnityEngine.Rendering;

namespace Jetpack
{
    /// <summary>
    /// The glider: a curved, double-surface canopy hanging above the player on four suspension
    /// lines that run down to the shoulders. It unfolds and folds on the Open flag and sways
    /// gently while deployed; the canopy is painted in the owner's outfit colours when known.
    /// </summary>
    internal class GliderVisual : MonoBehaviour
    {
        private static readonly Color DefaultPrimary = new Color(0.93f, 0.87f, 0.72f);
        private static readonly Color DefaultSecondary = new Color(0.70f, 0.16f, 0.12f);

        // Key of the outfit the canopy was last painted for. See OutfitColors.cs.
        private int _outfitKey = int.MinValue;

        /// <summary>
        /// Shared across all gliders and never destroyed here.
        /// </summary>
        private static Material _canopyBaseMaterial;
        private static Material _lineMaterial;
        private static Mesh _canopyMesh;

        private Player _player;
        private VisEquipment _vis;
        private Material _material;
        private Texture2D _texture;
        private Transform _canopy;
        private Transform _leftShoulder;
        private Transform _rightShoulder;
        private LineRenderer[] _lines;
        private Vector3[] _lineAnchors;

        /// <summary>Whether the glider should be deployed.</summary>
        public bool Open;

        /// <summary>0 = packed, 1 = fully deployed; animated in Tick.</summary>
        private float _deploy;

        // Canopy geometry - span x = +-HalfSpan metres, chord z = +-Chord/2 metres,
        // arched Camber metres, the tips drooping EndDroop below the root.
        private const float CanopyHeight = 3.0f;
        private const float HalfSpan = 1.7f;
        private const float Chord = 1.3f;
        private const float EndDroop = 0.65f;
        private const float Camber = 0.15f;

        public static GliderVisual Create(Player player)
        {
            var go = new GameObject("JetpackGlider");
            go.transform.SetParent(player.transform, false);

            var v = go.AddComponent<GliderVisual>();
            v.Build(player);
            return v;
        }

        private void Build(Player player)
        {
            _player = player;
            _vis = player.GetComponent<VisEquipment>();

            EnsureResources();

            _texture = new Texture2D(128, 32, TextureFormat.RGBA32, true)
            {
                wrapMode = TextureWrapMode.Clamp,
                filterMode = FilterMode.Bilinear,
            };
            FillStripes(_texture, DefaultPrimary, DefaultSecondary);

            // Each glider gets its own material and texture instance so players with different
            // outfits show different colours; both are destroyed in OnDestroy.
            _material = new Material(_canopyBaseMaterial) { mainTexture = _texture };

            // The shoulders are where the suspension lines take their weight.
            var animator = player.GetComponentInChildren<Animator>();
            if (animator != null && animator.isHuman)
            {
                _leftShoulder = animator.GetBoneTransform(HumanBodyBones.LeftShoulder);
                _rightShoulder = animator.GetBoneTransform(HumanBodyBones.RightShoulder);
            }

            // The canopy, as a child object so it can be shown and hidden on its own.
            var cgo = new GameObject("Canopy");
            cgo.transform.SetParent(transform, false);
            cgo.AddComponent<MeshFilter>().sharedMesh = _canopyMesh;
            var mr = cgo.AddComponent<MeshRenderer>();
            mr.sharedMaterial = _material;
            mr.shadowCastingMode = ShadowCastingMode.On;
            _canopy = cgo.transform;

            // Four lines from the canopy's underside down to the shoulders.
            float y = -0.416f;
            _lineAnchors = new[]
            {
                new Vector3(-1.36f, y, 0.39f),
                new Vector3(-1.36f, y, -0.39f),
                new Vector3(1.36f, y, 0.39f),
                new Vector3(1.36f, y, -0.39f),
            };
            _lines = new LineRenderer[_lineAnchors.Length];
            for (int i = 0; i < _lines.Length; i++)
            {
                var lgo = new GameObject("Line" + i);
                lgo.transform.SetParent(transform, false);
                var lr = lgo.AddComponent<LineRenderer>();
                lr.sharedMaterial = _lineMaterial;
                lr.useWorldSpace = true;
                lr.positionCount = 2;
                lr.startWidth = lr.endWidth = 0.018f;
                lr.startColor = lr.endColor = new Color(0.2f, 0.15f, 0.1f);
                lr.shadowCastingMode = ShadowCastingMode.Off;
                _lines[i] = lr;
            }

            // Starts hidden; Tick shows it once the deploy value rises above zero.
            SetVisible(false);
        }

        private void OnDestroy()
        {
            if (_material != null) Destroy(_material);
            if (_texture != null) Destroy(_texture);
        }

        /// <summary>
        /// Animates the deploy and sway and keeps the suspension lines attached to the player.
        /// </summary>
        public void Tick()
        {
            if (_player == null) return;

            // Armour paints at runtime when the player changes kit - repaint then, not on a timer.
            if (Open) RefreshColorsIfOutfitChanged();

            // Opening takes about 0.29 s (1 / 3.5) and folding about 0.17 s (1 / 6), so the glider
            // packs away faster than it deploys.
            _deploy = Mathf.MoveTowards(_deploy, Open ? 1f : 0f, Time.deltaTime * (Open ? 3.5f : 6f));

            // The small threshold hides the canopy and lines as soon as the fold reaches packed,
            // rather than leaving a sliver drawn at near-zero scale.
            bool visible = _deploy > 0.001f;
            SetVisible(visible);
            if (!visible) return;

            float e = Mathf.SmoothStep(0f, 1f, _deploy);

            // Rises above the player as it opens and sways gently; the lines are attached to
            // the shoulders below, so it all reads as one glider.
            float t = Time.time;
            transform.localPosition = new Vector3(0f, Mathf.Lerp(1.6f, CanopyHeight, e), 0);
            transform.localRotation = Quaternion.Euler(
                Mathf.Sin(t * 1.3f) * 2f - 6f,
                0,
                Mathf.Sin(t * 0.9f) * 4f);
            // Spreads off the packed fabric as it fills
            transform.localScale = new Vector3(Mathf.Lerp(0.1f, 1f, e), Mathf.Lerp(0.3f, 1f, e), Mathf.Lerp(0.5f, 1f, e));

            // Suspension lines.
            var leftPoint = _player.transform.position + Vector3.up * 1.45f - _player.transform.right * 0.22f;
            var rightPoint = _player.transform.position + Vector3.up * 1.45f + _player.transform.right * 0.22f;
            for (int i = 0; i < _lines.Length; i++)
            {
                // Anchors 0 and 1 sit at negative x and go to the left shoulder; anchors 2 and 3
                // go to the right.
                bool left = i < 2;
                var shoulder = left ? _leftShoulder : _rightShoulder;
                // Without a humanoid rig the lines end at fixed points 1.45 m up and 0.22 m to
                // either side of the player.
                var end = shoulder != null ? shoulder.position : (left ? leftPoint : rightPoint);
                _lines[i].SetPosition(0, _canopy.TransformPoint(_lineAnchors[i]));
                _lines[i].SetPosition(1, end);
            }
        }

        private void RefreshColorsIfOutfitChanged()
        {
            // Repaints only when the outfit key changes; the key starts at int.MinValue so the
            // first open always paints.
            int k = OutfitColors.OutfitKey(_vis);
            if (k == _outfitKey) return;
            _outfitKey = k;

            Color primary, secondary;
            bool fromOutfit = OutfitColors.TryGetPalette(_vis, out primary, out secondary);
            if (!fromOutfit)
            {
                primary = DefaultPrimary;
                secondary = DefaultSecondary;
            }

            FillStripes(_texture, primary, secondary);
            JetpackPlugin.Log.LogInfo(
                "Glider colours for '" + _player.GetPlayerName() +
                "': #" + ColorUtility.ToHtmlStringRGB(primary) +
                " / #" + ColorUtility.ToHtmlStringRGB(secondary) +
                " (" + (fromOutfit ? "from outfit" : "default") + ").");
        }

        private void SetVisible(bool visible)
        {
            // Only toggles when the state differs, since Tick calls this every frame.
            if (_canopy.gameObject.activeSelf != visible) _canopy.gameObject.SetActive(visible);
            foreach (var r in _lines) r.enabled = visible;
        }

        /* ------------------------------------------------------------------ *
         * Shared resources
         * ------------------------------------------------------------------ */

        private static void EnsureResources()
        {
            // The mesh and materials are static and built once, then shared by every glider; the
            // first player to open one pays for the build.
            if (_canopyMesh != null) return;

            _canopyMesh = BuildCanopyMesh();

            // Tries shaders in order and keeps the first one Shader.Find returns.
            var shader = new[] { "Standard", "Legacy Shaders/Diffuse",
                                 "Legacy Shaders/Particles/Alpha Blended", "Sprites/Default" }
                .Select(Shader.Find).FirstOrDefault(sh => sh != null);

            _canopyBaseMaterial = new Material(shader) { color = Color.white };
            if (_canopyBaseMaterial.HasProperty("_Glossiness")) _canopyBaseMaterial.SetFloat("_Glossiness", 0.15f);
            JetpackPlugin.Log.LogInfo("Glider canopy shader: '" + shader?.name + "'.");

            var lineShader = Shader.Find("Sprites/Default");
            // Falls back to the canopy base material so the lines still have a material.
            _lineMaterial = lineShader != null ? new Material(lineShader) : _canopyBaseMaterial;
        }

        /// <summary>
        /// The canopy itself: a grid rectangular in plan, 2 * HalfSpan wide and Chord deep,
        /// arched by Camber along the chord and drooping EndDroop towards the tips.
        /// Double-surface, with UVs running across the span.
        /// </summary>
        private static Mesh BuildCanopyMesh()
        {
            const int nx = 24, nz = 6;                      // grid cells
            const int verts = (nx + 1) * (nz + 1);

            var points = new Vector3[verts * 2];
            var uv = new Vector2[verts * 2];
            for (int j = 0; j <= nz; j++)
            {
                for (int i = 0; i <= nx; i++)
                {
                    float u = (float)i / nx;            // 0 = port tip, 1 = starboard tip
                    float w = (float)j / nz;            // 0 = trailing edge, 1 = leading edge
                    float x = u * 2f - 1f;                      // -1..1
                    float y = w * 2f - 1f;                      // -1..1
                    // Droop is quadratic in span: x = ±1 at the tips gives -0.65 m, while the
                    // chord arch peaks at +0.15 m mid-chord and is 0 at both edges.
                    float z = -EndDroop * x * x + Camber * (1f - y * y);

                    var p = new Vector3(x * HalfSpan, z, y * Chord / 2f);    // y and z swapped in world space
                    int k = j * (nx + 1) + i;
                    // Every vertex is stored twice, the second copy offset by verts, so each
                    // surface gets its own normals from RecalculateNormals instead of averaged,
                    // cancelling ones.
                    points[k] = points[k + verts] = p;
                    uv[k] = uv[k + verts] = new Vector2(u, w);
                }
            }

            // 24 x 6 cells, 2 triangles each, 3 indices, both surfaces: 1728 indices.
            var tris = new int[nx * nz * 6 * 2];    // twice - both surfaces
            int ti = 0;
            for (int j = 0; j < nz; j++)
            {
                for (int i = 0; i < nx; i++)
                {
                    int v00 = j * (nx + 1) + i;
                    int v10 = v00 + 1;
                    int v01 = v00 + (nx + 1);
                    int v11 = v01 + 1;

                    // Top surface, wound toward the positive y (Unity's up in local render space).
                    tris[ti++] = v00; tris[ti++] = v01; tris[ti++] = v10;
                    tris[ti++] = v10; tris[ti++] = v01; tris[ti++] = v11;

                    // Underside, opposed.
                    tris[ti++] = v00 + verts; tris[ti++] = v10 + verts; tris[ti++] = v01 + verts;
                    tris[ti++] = v10 + verts; tris[ti++] = v11 + verts; tris[ti++] = v01 + verts;
                }
            }

            var m = new Mesh
            {
                name = "JetpackGliderCanopy",
                vertices = points,
                uv = uv,
                triangles = tris,
            };
            m.RecalculateNormals();
            m.RecalculateBounds();
            return m;
        }

        /// <summary>
        /// Paints the canopy in alternating bands across its span with a darker leading edge.
        /// </summary>
        private static void FillStripes(Texture2D tex, Color a, Color b)
        {
            int w = tex.width, h = tex.height;
            // 55% towards black: a primary of 0.93 becomes about 0.42.
            var leading = Color.Lerp(a, Color.black, 0.55f);
            var px = new Color[w * h];
            for (int y = 0; y < h; y++)
            {
                for (int x = 0; x < w; x++)
                    px[y * w + x] = y >= h - 3 ? leading : ((x * 9 / w) % 2 == 0 ? a : b);
            }
            tex.SetPixels(px);
            tex.Apply();
        }
    }
}
