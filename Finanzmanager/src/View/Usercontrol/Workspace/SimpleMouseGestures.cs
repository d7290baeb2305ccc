using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Input;
using DevExpress.Xpf.Grid;

namespace Finanzmanager.View.Usercontrol.Workspace
{
    /// <summary>
    /// Mouse gestures on a grid: the right mouse button is held down while the mouse is moved, and
    /// on release the command whose list of directions equals the strokes drawn is executed. A
    /// stroke counts once the mouse has moved MIN_STROKE_LENGTH pixels in one direction; a repeated
    /// direction adds no second stroke.
    /// </summary>
    public class SimpleMouseGestures
    {
        public enum EGestureDirections { left, right, up, down }

        private const double MIN_STROKE_LENGTH = 50d;

        private readonly GridControl _Grid;
        private readonly Dictionary<ICommand, List<EGestureDirections>> _Commands;
        private readonly List<EGestureDirections> _Strokes = new List<EGestureDirections>();
        private Point? _StrokeStart;

        public SimpleMouseGestures(GridControl Grid, Dictionary<ICommand, List<EGestureDirections>> Commands)
        {
            _Grid = Grid;
            _Commands = Commands;

            _Grid.PreviewMouseRightButtonDown += Grid_PreviewMouseRightButtonDown;
            _Grid.PreviewMouseMove += Grid_PreviewMouseMove;
            _Grid.PreviewMouseRightButtonUp += Grid_PreviewMouseRightButtonUp;
        }

        private void Grid_PreviewMouseRightButtonDown(object sender, MouseButtonEventArgs e)
        {
            _Strokes.Clear();
            _StrokeStart = e.GetPosition(_Grid);
        }

        private void Grid_PreviewMouseMove(object sender, MouseEventArgs e)
        {
            if (!_StrokeStart.HasValue || e.RightButton != MouseButtonState.Pressed) return;

            Vector lMove = e.GetPosition(_Grid) - _StrokeStart.Value;
            EGestureDirections lDirection;

            if (Math.Abs(lMove.X) >= MIN_STROKE_LENGTH && Math.Abs(lMove.X) > Math.Abs(lMove.Y))
                lDirection = lMove.X > 0 ? EGestureDirections.right : EGestureDirections.left;
            else if (Math.Abs(lMove.Y) >= MIN_STROKE_LENGTH && Math.Abs(lMove.Y) > Math.Abs(lMove.X))
                lDirection = lMove.Y > 0 ? EGestureDirections.down : EGestureDirections.up;
            else
                return;

            if (_Strokes.Count == 0 || _Strokes.Last() != lDirection) _Strokes.Add(lDirection);
            _StrokeStart = e.GetPosition(_Grid);
        }

        private void Grid_PreviewMouseRightButtonUp(object sender, MouseButtonEventArgs e)
        {
            _StrokeStart = null;
            if (_Strokes.Count == 0) return;

            foreach (var lCommand in _Commands)
            {
                if (lCommand.Value.SequenceEqual(_Strokes) && lCommand.Key.CanExecute(null))
                {
                    lCommand.Key.Execute(null);
                    break;
                }
            }
            _Strokes.Clear();
        }
    }
}
