/*
 * Checks AxCoolBar while no ActiveX control stands behind it, in three independent tests that each
 * build their own bar. The first reaches members by reflection and expects each to fail with
 * InvalidActiveXStateException. The second expects Enabled to keep its value anyway. The third
 * drives AxCoolBarEventMulticaster and expects it to raise the matching event on the bar, then
 * copy the handler's field changes back into its ref arguments.
 */
using System;
using System.Collections.Generic;
using System.Reflection;
using System.Windows.Forms;
using AxComCtl3;
using Xunit;

// Under Mono an AxHost never gets its ActiveX control: these tests never show an AxCoolBar or create its handle.
public class AxCoolBarTests
{
    /// <summary>
    /// Gives the test separate DataObject instances that it can tell apart by identity.
    /// </summary>
    class Data : VBRUN.DataObject { }

    [Theory]
    [InlineData("Picture")] [InlineData("CtlForeColor")] [InlineData("CtlBackColor")] [InlineData("EmbossHighlight")]
    [InlineData("EmbossShadow")] [InlineData("EmbossPicture")] [InlineData("Bands")] [InlineData("RowCount")]
    [InlineData("ImageList")] [InlineData("FixedOrder")] [InlineData("BandBorders")] [InlineData("VariantHeight")]
    [InlineData("Orientation")] [InlineData("OLEDropMode")] [InlineData("hwnd")] [InlineData("MouseIcon")]
    [InlineData("MousePointer")] [InlineData("OLEDrag")] [InlineData("Refresh")] [InlineData("AboutBox")]
    public void MembersThrowWithoutTheControl(string name)
    {
        var bar = new AxCoolBar();
        var calls = new List<Action>();
        var p = typeof(AxCoolBar).GetProperty(name);
        // A name with no property is taken as a parameterless method, such as Refresh or AboutBox.
        if (p == null)
            calls.Add(() => typeof(AxCoolBar).GetMethod(name, Type.EmptyTypes).Invoke(bar, null));
        else
        {
            calls.Add(() => p.GetValue(bar));
            // A writable property is also set to its type's default value (zero for value types,
            // null otherwise), so the setter must fail as well as the getter.
            if (p.CanWrite)
                calls.Add(() => p.SetValue(bar, p.PropertyType.IsValueType ? Activator.CreateInstance(p.PropertyType) : null));
        }
        foreach (var call in calls)
        {
            // Reflection wraps whatever the member throws in TargetInvocationException, so the
            // real failure is the inner exception.
            var e = Assert.Throws<TargetInvocationException>(call);
            Assert.IsType<AxHost.InvalidActiveXStateException>(e.InnerException);
        }
    }

    [Fact]
    public void EnabledFallsBackToTheBaseWithoutTheControl()
    {
        var bar = new AxCoolBar();
        // Each write is read straight back, so Enabled must hold its value without the control.
        bar.Enabled = false;
        Assert.False(bar.Enabled);
        bar.Enabled = true;
        Assert.True(bar.Enabled);
    }

    [Fact]
    public void MulticasterRaisesEachEventOnTheControlAndWritesBack()
    {
        var bar = new AxCoolBar();
        var sink = new AxCoolBarEventMulticaster(bar);
        int effect = 1;
        sink.OLECompleteDrag(ref effect); // no handler: dropped, value unchanged
        Assert.Equal(1, effect);

        var raised = new List<string>();
        Action<object, string> seen = (s, n) => { Assert.Same(bar, s); raised.Add(n); };
        VBRUN.DataObject data = new Data(), other = new Data();
        // Each handler checks that the sender is the bar, records its own name and changes the
        // event's fields; the ref arguments after each sink call show what was copied back.
        bar.OLECompleteDrag += (s, e) => { seen(s, "OLECompleteDrag"); e.effect = 0; };
        bar.OLEDragDrop += (s, e) => { seen(s, "OLEDragDrop"); e.data = other; e.effect = 2; e.button = 3; e.shift = 4; e.x = 5; e.y = 6; };
        bar.OLEDragOver += (s, e) => { seen(s, "OLEDragOver"); e.effect = 7; e.state = 8; };
        bar.OLEGiveFeedback += (s, e) => { seen(s, "OLEGiveFeedback"); e.effect = 9; e.defaultCursors = false; };
        bar.OLESetData += (s, e) => { seen(s, "OLESetData"); e.data = other; e.dataFormat = 10; };
        bar.OLEStartDrag += (s, e) => { seen(s, "OLEStartDrag"); e.allowedEffects = 11; };
        bar.ResizeEvent += (s, e) => seen(s, "Resize");
        bar.MouseMoveEvent += (s, e) => { seen(s, "MouseMove"); Assert.Equal(1.5f, e.x); };
        bar.MouseDownEvent += (s, e) => { seen(s, "MouseDown"); Assert.Equal(1, e.button); };
        bar.MouseUpEvent += (s, e) => { seen(s, "MouseUp"); Assert.Equal(2, e.shift); };
        bar.ClickEvent += (s, e) => seen(s, "Click");
        bar.DblClick += (s, e) => seen(s, "DblClick");
        bar.HeightChanged += (s, e) => { seen(s, "HeightChanged"); Assert.Equal(42f, e.newHeight); };

        sink.OLECompleteDrag(ref effect);
        Assert.Equal(0, effect);
        short button = 1, shift = 1, state = 1, format = 1;
        float x = 1, y = 1;
        sink.OLEDragDrop(ref data, ref effect, ref button, ref shift, ref x, ref y);
        Assert.Equal(new object[] { other, 2, (short)3, (short)4, 5f, 6f }, new object[] { data, effect, button, shift, x, y });
        // OLEDragOver's handler leaves data, button, shift, x and y alone, so data stays null, the
        // others keep 3, 4, 5, 6 from OLEDragDrop, and only effect and state become 7 and 8.
        data = null;
        sink.OLEDragOver(ref data, ref effect, ref button, ref shift, ref x, ref y, ref state);
        Assert.Equal(new object[] { null, 7, (short)3, (short)4, 5f, 6f, (short)8 }, new object[] { data, effect, button, shift, x, y, state });
        bool cursors = true;
        sink.OLEGiveFeedback(ref effect, ref cursors);
        Assert.Equal(9, effect);
        Assert.False(cursors);
        data = null;
        sink.OLESetData(ref data, ref format);
        Assert.Same(other, data);
        Assert.Equal(10, format);
        // data is still the other object set by OLESetData; the handler's allowedEffects of 11
        // comes back through effect.
        sink.OLEStartDrag(ref data, ref effect);
        Assert.Equal(11, effect);
        sink.Resize();
        // Each of these values is checked inside its handler: x 1.5 for MouseMove, button 1 for
        // MouseDown, shift 2 for MouseUp.
        sink.MouseMove(0, 0, 1.5f, 0);
        sink.MouseDown(1, 0, 0, 0);
        sink.MouseUp(0, 2, 0, 0);
        sink.Click();
        sink.DblClick();
        sink.HeightChanged(42f);
        // Each event must have been raised exactly once, in the order the sink was called.
        Assert.Equal(new[] { "OLECompleteDrag", "OLEDragDrop", "OLEDragOver", "OLEGiveFeedback", "OLESetData", "OLEStartDrag",
            "Resize", "MouseMove", "MouseDown", "MouseUp", "Click", "DblClick", "HeightChanged" }, raised);
    }
}
